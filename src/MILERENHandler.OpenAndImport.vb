' Supplies the per-row hooks, the pre-sampling export query and the file loading for one EDD
' format handler. The row hooks each take one EDD row. They decide whether a target table is
' filled, which column holds a company or lab name, or what date-time a result carries. Open picks
' a loader by file extension. Excel files with ".clp." in the name go to LoadSuperset, which has
' CreateDataSet split one wide sheet at its break_1 and break_2 header columns into sample, result
' and batch tables, then copies those column by column into the format's tables. Each EDD table is
' filled between InitializeLoad and FinalizeLoad.
#Region " Imports "

Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports EarthSoft.Common.Data
Imports EarthSoft.Common.Windows.UIUtility
Imports EarthSoft.EDP
Imports EarthSoft.EDP.IO
Imports System.IO
Imports EarthSoft.Common

#End Region ' Imports

Partial Public Class MILERENHandler
    Inherits EddCustomHandler

#Region " Private Member Fields "

#End Region ' Private Member Fields

#Region " Handler Methods "

    ''' <summary>
    ''' Displays the Long Name of the Subcontractor / Company on the Export File Selection Page
    ''' </summary>
    ''' <param name="eddRow">The eddRow parameter is a reference to the row of the Format Definition on which this override is being called.</param>
    ''' <returns>The method returns the subcontractor_name_code / construct_contractor.</returns>
    ''' <remarks>
    ''' Added as per INC0042850.
    ''' </remarks> 
    Public Function HandleSubcontractorLongNames(eddRow As DataRow) As Object
        Dim strLongName As String = ""

        ' The table name picks the column that holds the name. Location rows use the
        ' subcontractor, both result tables use the lab, and well rows use the construction
        ' contractor.
        Select Case eddRow.Table.TableName.ToUpper

            Case "EPAR2LOC_V1"
                strLongName = "subcontractor_name_code"

            Case "EPAR2TRS_V1", "EPAR2TRSQC_V1"
                strLongName = "lab_name_code"

                'Added for C-371-1755,1829
            Case "EPAR2WEL_V1"
                strLongName = "construct_contractor"

        End Select


        ' Values longer than 20 characters are cut to their first 20, so a 25-character name
        ' returns characters 1 to 20. DBNull and shorter values come back unchanged. The Length
        ' call is late bound on the Object cell value.
        If (eddRow(strLongName) IsNot DBNull.Value AndAlso ((eddRow(strLongName).length) > 20)) Then
            Return CType(eddRow(strLongName), String).Substring(0, 20)
        Else
            Return eddRow(strLongName)
        End If

    End Function

    ''' <summary>
    ''' Reset alternate coordinates to the location coordinates in-order to properly validate 
    ''' the forced / required property.
    ''' </summary>
    ''' <param name="eddRow">The eddRow parameter is a reference to the row of the 
    ''' Format Definition on which this override is being called.</param>
    ''' <returns>Function returns True She indicates to create the 
    ''' DtCoordinate table on the system.</returns>
    ''' <remarks>
    ''' 1. If dt_location considered by the client, then need to revert 
    ''' back the below change.
    ''' 2. Added per Defect #C-484
    ''' </remarks>
    Public Function Populate_dt_coordinate(eddRow As DataRow) As Boolean

        ' Any one of the four alternate coordinate fields being filled returns True. Only a row
        ' with all four null returns False.
        If Not eddRow.IsNull("alt_identifier") _
            OrElse (Not eddRow.IsNull("alt_x_coord")) _
            OrElse (Not eddRow.IsNull("alt_y_coord")) _
            OrElse (Not eddRow.IsNull("alt_coord_type_code")) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Indicates to populate a subcontractor table if subcontractor name code is present 
    ''' in the edd file.
    ''' </summary>
    ''' <param name="eddRow">The eddRow parameter is a reference to the row of the 
    ''' Format Definition / Table definition on which this override is being called.</param>
    ''' <returns>Function returns True She indicates to populate the rt_company table with a 
    ''' new subcontractor name / otherwise skip the table.</returns>
    ''' <remarks>
    ''' Added per Defect #C-484
    ''' </remarks>
    Public Function Populate_rt_company(ByVal eddRow As System.Data.DataRow) As Boolean

        ' True whenever the row carries any subcontractor name code, whatever its content.
        Return Not eddRow.IsNull("subcontractor_name_code")

    End Function

    ''' <summary>
    ''' Same null test as Populate_rt_company, applied to the construct_contractor column.
    ''' </summary>
    Public Function Populate_construct_contractor(ByVal eddRow As System.Data.DataRow) As Boolean

        Return Not eddRow.IsNull("construct_contractor")

    End Function


    ''' <summary>
    ''' Same null test, applied to the lab_name_code column.
    ''' </summary>
    Public Function Populate_lab_name_code(ByVal eddRow As System.Data.DataRow) As Boolean

        Return Not eddRow.IsNull("lab_name_code")

    End Function

    ''' <summary>
    ''' Indicates to populate a well completions table if depth to top of 
    ''' screen column is present in the edd file.
    ''' </summary>
    Public Function Populate_dt_well_segment(ByVal eddRow As System.Data.DataRow) As Boolean
        'return True if you wish to populate this table, False otherwise 
        Return Not eddRow.IsNull("depth_to_top_of_screen")
    End Function

    Public Function Populate_dt_well(ByVal eddRow As System.Data.DataRow) As Boolean

        ' Either the bedrock depth or the top of casing elevation alone is enough to return True.
        If Not eddRow.IsNull("depth_to_bedrock") OrElse (Not eddRow.IsNull("top_casing_elev")) Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Populate the dt_basic_well table
    ''' </summary>
    Public Function Populate_dt_basic_well(ByVal eddRow As System.Data.DataRow) As Boolean

        ' A well ID, casing elevation, bottom depth or top-of-screen depth each returns True on
        ' its own. top_casing_elev is also tested by Populate_dt_well, so a row with only that
        ' value passes both tests.
        If Not eddRow.IsNull("well_ID") OrElse (Not eddRow.IsNull("top_casing_elev")) OrElse (Not eddRow.IsNull("depth_to_bottom_of_well")) OrElse (Not eddRow.IsNull("depth_to_top_of_screen")) Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Get and return the result date for a laboratory result
    ''' </summary>
    ''' <returns>result date as DateTime</returns>
    Public Function GetResultDate(ByVal eddRow As DataRow) As DateTime
        Dim resultDateTime As New DateTime
        ' A null result date yields DateTime.MinValue instead of an error, so callers can test for
        ' that value.
        If eddRow.IsNull("result_date") Then
            resultDateTime = DateTime.MinValue
        Else
            ' The date is reformatted as yyyy-MM-dd and the raw result_time text is appended, then
            ' the whole string is parsed. A time of "14:30" gives "yyyy-MM-dd 14:30". An empty
            ' time leaves only the date, which parses as midnight. Time text the parser cannot
            ' read throws.
            resultDateTime = DateTime.Parse(String.Format("{0:yyyy-MM-dd} {1}", CDate(eddRow.Item("result_date")), eddRow.Item("result_time")))
        End If

        Return resultDateTime
    End Function

    ''' <summary>
    ''' Get and return the result date for a water level
    ''' </summary>
    ''' <returns>result date as DateTime</returns>
    Public Function GetWaterLevelDate(ByVal eddRow As System.Data.DataRow, targetRow As DataRow) As DateTime
        Dim resultDateTime As New DateTime

        ' Built the same way as GetResultDate, but with no null check. sample_date must be set,
        ' because CDate of DBNull throws.
        resultDateTime = DateTime.Parse(String.Format("{0} {1}", CDate(eddRow.Item("sample_date")).ToString("yyyy-MM-dd"), eddRow.Item("measurement_time")))
        Return resultDateTime
    End Function

    Public Function HasTaskCode(ByVal eddRow As System.Data.DataRow) As Boolean

        Return Not eddRow.IsNull("task_code")

    End Function

#End Region ' Handler Methods

#Region " Pre-Sampling "

    ''' <summary>
    ''' This method populates the specified
    ''' </summary>
    Public Overrides Function PopulatePreSamplingEdd(ByVal Efd As EddFormatDefinition, ByVal Pkg As EddPackage, ByVal TaskCode As String, ByVal FieldOrLab As String) As String

        ' anything defined here is also in the generated SQL (for a pre-sampling plan)
        Dim SqlSelect As String = String.Empty

        ' Returns one row per location of the current facility. The left outer joins keep
        ' locations that have no coordinate, well or datum record, with those fields null. A
        ' location with several coordinate or datum rows appears once per combination. The ''
        ' literals keep screen depths, depth unit and post_mining_cutoff present but blank, and
        ' the aliases rename columns to the EDD names.
        SqlSelect += " SELECT     dt_facility.facility_code, dt_location.sys_loc_code, dt_coordinate.x_coord as Longitude , dt_coordinate.y_coord as Latitude, dt_coordinate.elev as surf_elev,   "
        SqlSelect += "                       dt_coordinate.elev_unit, dt_coordinate.coord_type_code, dt_coordinate.observation_date, dt_coordinate.identifier AS coord_identifier,  "
        SqlSelect += "                      dt_coordinate.horz_collect_method_code, dt_coordinate.horz_accuracy_value, dt_coordinate.horz_accuracy_unit,  "
        SqlSelect += "                      dt_coordinate.horz_datum_code, dt_coordinate.elev_collect_method_code, dt_coordinate.elev_accuracy_value,  "
        SqlSelect += "                      dt_coordinate.elev_accuracy_unit, dt_coordinate.elev_datum_code, dt_coordinate.source_scale,  "
        SqlSelect += "                      dt_coordinate.company_code AS subcontractor_name_code, dt_coordinate.verification_code, dt_coordinate.reference_point,  "
        SqlSelect += "                      dt_coordinate.geometric_type_code, dt_coordinate.rank, dt_location.loc_name, dt_location.loc_desc, dt_location.loc_type,  "
        SqlSelect += "                      dt_location.loc_purpose, dt_location.subfacility_code, dt_location.within_facility_yn, dt_location.loc_county_code,  "
        SqlSelect += "                      dt_location.loc_district_code, dt_location.loc_state_code, dt_location.loc_major_basin, dt_location.loc_minor_basin,  "
        SqlSelect += "                      dt_coordinate.remark, dt_location.total_depth, dt_well.depth_to_bedrock, '' AS depth_to_top_of_screen,  "
        SqlSelect += "                      '' AS depth_to_bottom_of_screen, '' As depth_unit, dt_well.top_casing_elev,  "
        SqlSelect += "                      dt_measure_datum.datum_value, dt_measure_datum.datum_unit, dt_measure_datum.step_or_linear,  "
        SqlSelect += "                      dt_measure_datum.datum_collect_method_code, dt_measure_datum.datum_desc, dt_measure_datum.start_date AS datum_start_date,  "
        SqlSelect += "                      dt_location.geologist, dt_location.inspector, dt_location.stream_code, dt_location.start_date,  "
        SqlSelect += "                      dt_location.remark_2 AS loc_status, dt_location.loc_type_2, '' AS post_mining_cutoff "
        SqlSelect += " FROM                  dt_location INNER JOIN "
        SqlSelect += "                      dt_facility ON dt_location.facility_id = dt_facility.facility_id     "
        SqlSelect += "                      LEFT OUTER JOIN     dt_coordinate ON dt_location.facility_id = dt_coordinate.facility_id AND  "
        SqlSelect += "                      dt_location.sys_loc_code = dt_coordinate.sys_loc_code LEFT OUTER JOIN "
        SqlSelect += "                      dt_well ON dt_location.facility_id = dt_well.facility_id AND dt_location.sys_loc_code = dt_well.sys_loc_code LEFT OUTER JOIN "
        SqlSelect += "                      dt_measure_datum ON dt_location.facility_id = dt_measure_datum.facility_id AND  "
        SqlSelect += "                               dt_location.sys_loc_code = dt_measure_datum.sys_loc_code  "
        ' String.Format fills {0} below with the connection's facility id, so the query text must
        ' contain no other braces.
        SqlSelect += " where dt_facility.facility_id = {0} "

        ' The query result is loaded straight into EPAR2LOC_V1 between InitializeLoad and
        ' FinalizeLoad.
        With CType(Efd.Tables("EPAR2LOC_V1"), EddTable)
            .InitializeLoad()
            Pkg.Connection.Fill(Efd, .TableName, New SafeSqlString(String.Format(SqlSelect, Pkg.Connection.FacilityId)))
            .FinalizeLoad()
        End With

        Dim dt As DateTime = DateTime.Now
        ' HH is the 24-hour hour. For example, an export at 13:05:09 gives a stamp ending "130509".
        Dim dte As String = dt.ToString("MMddyyyyHHmmss")

        ' The returned name joins the 14-digit stamp, the facility code and the format name with
        ' dots.
        Return String.Format("{0}.{1}.{2}", dte, Pkg.Connection.SelectedFacility.Code, Efd.Name)

    End Function

#End Region ' Pre-Sampling

#Region " Superset "

    ''' <summary>
    ''' The dialog is late bound as Object, so Title, MultiSelect, Filter and FilterIndex are
    ''' resolved at run time. The superset filter is appended to any filter the dialog already has,
    ''' and the dialog is kept in OpenDialog.
    ''' </summary>
    Public Overrides Sub SetupOpenFileDialog(dialog As Object, FormatName As String)
        dialog.Title = $"Select {FormatName} Data File"
        dialog.MultiSelect = False
        With dialog
            .Filter &= "|Superset EDDs (*.clp.xls)|*.clp.xls"
            .FilterIndex = 0
        End With
        OpenDialog = dialog
    End Sub

    Public Overrides Function Open(ByVal filename As String, ByRef Efd As EddFormatDefinition, Optional ByVal tablename As String = "") As Boolean
        Dim success As Boolean = False

        ' Only the lower-cased extension chooses the loader. tablename matters only for the text
        ' paths, which load a single table.
        Select Case Path.GetExtension(filename).ToLower
            Case ".xls", ".xlsx"
                ' Only Excel files with ".clp." in the name take the superset path. "run.clp.xls"
                ' goes to LoadSuperset, while "run.xls" goes to the ordinary workbook loader.
                If filename.ToLower.Contains(".clp.") Then
                    success = LoadSuperset(filename, Efd)
                Else
                    success = ExcelFile.LoadWorkbook(filename, Efd)
                End If
            Case ".xml"
                success = XmlFile.LoadFile(filename, Efd)
            Case ".csv"
                ' CSV files use a comma delimiter and a double-quote qualifier. Any unlisted
                ' extension falls through to the default text loader.
                success = TextFile.LoadFile(filename, Efd.GetTable(tablename), ","c, """"c)
            Case ".zip", ".edd"
                success = ZipFile.LoadFile(filename, Efd)
            Case ".mdb"
                success = MdbFile.LoadDatabase(filename, Efd)
            Case Else
                success = TextFile.LoadFile(filename, Efd.GetTable(tablename))
        End Select

        Return success
    End Function

    Public Function LoadSuperset(ByVal xlsFilename As String, ByRef Efd As EddFormatDefinition) As Boolean
        Try
            ' Only the first table of the imported workbook is read. A missing or empty table
            ' returns False before any EDD table is touched.
            Dim superSet As DataTable = ExcelFile.ImportWorkbook(xlsFilename).Tables(0)
            If superSet Is Nothing OrElse superSet.Rows.Count = 0 Then
                Return False
            End If

            ' Any error thrown by CreateDataSet lands in the Catch below, which shows it and
            ' returns False.
            Dim ds As DataSet = CreateDataSet(superSet)
            Dim sampleTable As EddTable = CType(Efd.Tables("EPAR2SMP_v1"), EddTable)
            Dim resultTable As EddTable = CType(Efd.Tables("EPAR2TRSQC_v1"), EddTable)
            Dim batchTable As EddTable = CType(Efd.Tables("EPAR2BAT_v1"), EddTable)

            ' All three tables are opened for loading before any row is copied, and they are
            ' finalized together at the end.
            sampleTable.InitializeLoad()
            resultTable.InitializeLoad()
            batchTable.InitializeLoad()

            Dim newRow As DataRow

            ' samples
            Dim sampleSource As DataTable = ds.Tables("sample")
            Dim sampleRow As DataRow
            Dim sampleIndex As Integer
            Dim sampleColumnName As String
            ' Only EddColumn columns of the target are filled. A source column with the same name
            ' is used first. Otherwise the source column at the same position is used if IsSimilar
            ' matches. Blank or whitespace values are never copied, so the new row keeps its
            ' default there.
            For Each sampleRow In sampleSource.Rows
                newRow = sampleTable.NewRow()
                For sampleIndex = 0 To sampleTable.Columns.Count - 1
                    sampleColumnName = sampleTable.Columns(sampleIndex).ColumnName
                    If TypeOf sampleTable.Columns(sampleColumnName) Is EddColumn Then
                        If sampleSource.Columns.Contains(sampleColumnName) Then
                            If sampleRow(sampleColumnName).ToString.Trim <> String.Empty Then
                                newRow(sampleColumnName) = sampleRow(sampleColumnName)
                            End If
                        ElseIf sampleIndex < sampleSource.Columns.Count AndAlso IsSimilar(sampleColumnName, sampleSource.Columns(sampleIndex).ColumnName) AndAlso sampleRow(sampleIndex).ToString.Trim <> String.Empty Then
                            newRow(sampleColumnName) = sampleRow(sampleIndex)
                        End If
                    End If
                Next
                ' A row that received nothing is dropped.
                If Not IsEmptyRow(newRow) Then
                    sampleTable.Rows.Add(newRow)
                End If
            Next
            sampleSource = Nothing

            ' results
            Dim resultSource As DataTable = ds.Tables("results")
            Dim resultRow As DataRow
            Dim resultIndex As Integer
            Dim resultColumnName As String
            ' Same mapping as for samples, into EPAR2TRSQC_v1.
            For Each resultRow In resultSource.Rows
                newRow = resultTable.NewRow()
                For resultIndex = 0 To resultTable.Columns.Count - 1
                    resultColumnName = resultTable.Columns(resultIndex).ColumnName
                    If TypeOf resultTable.Columns(resultColumnName) Is EddColumn Then
                        If resultSource.Columns.Contains(resultColumnName) Then
                            If resultRow(resultColumnName).ToString.Trim <> String.Empty Then
                                newRow(resultColumnName) = resultRow(resultColumnName)
                            End If
                        ElseIf resultIndex < resultSource.Columns.Count AndAlso IsSimilar(resultColumnName, resultSource.Columns(resultIndex).ColumnName) AndAlso resultRow(resultIndex).ToString.Trim <> String.Empty Then
                            newRow(resultColumnName) = resultRow(resultIndex)
                        End If
                    End If
                Next
                If Not IsEmptyRow(newRow) Then
                    resultTable.Rows.Add(newRow)
                End If
            Next
            resultSource = Nothing

            ' batches
            Dim batchSource As DataTable = ds.Tables("batch")
            ' Same mapping again, into EPAR2BAT_v1.
            For Each batchRow As DataRow In batchSource.Rows
                newRow = batchTable.NewRow()
                For batchIndex As Integer = 0 To batchTable.Columns.Count - 1
                    Dim batchColumnName As String = batchTable.Columns(batchIndex).ColumnName
                    If TypeOf batchTable.Columns(batchColumnName) Is EddColumn Then
                        If batchSource.Columns.Contains(batchColumnName) Then
                            If batchRow(batchColumnName).ToString.Trim <> String.Empty Then
                                newRow(batchColumnName) = batchRow(batchColumnName)
                            End If
                        ElseIf batchIndex < batchSource.Columns.Count AndAlso IsSimilar(batchColumnName, batchSource.Columns(batchIndex).ColumnName) AndAlso batchRow(batchIndex).ToString.Trim <> String.Empty Then
                            newRow(batchColumnName) = batchRow(batchIndex)
                        End If
                    End If
                Next
                If Not IsEmptyRow(newRow) Then
                    batchTable.Rows.Add(newRow)
                End If
            Next
            batchSource = Nothing

            sampleTable.FinalizeLoad()
            resultTable.FinalizeLoad()
            batchTable.FinalizeLoad()

            ' Returns True when at least one of the three tables received a row.
            Return sampleTable.Rows.Count > 0 OrElse resultTable.Rows.Count > 0 OrElse batchTable.Rows.Count > 0
        Catch ex As Exception
            EarthSoft.Common.Message.Show(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds an unanchored, case-sensitive regex from text2 by following each underscore-separated
    ''' part with ".*". "lab_method" becomes "lab.*method.*", which matches "lab_anl_method_name"
    ''' because the parts only need to appear in order.
    ''' </summary>
    Private Function IsSimilar(ByVal text1 As String, ByVal text2 As String) As Boolean
        Dim pattern As String = ""
        For Each part As String In text2.Split("_"c)
            pattern &= String.Format("{0}.*", part)
        Next
        Return Regex.IsMatch(text1, pattern)
    End Function

    ''' <summary>
    ''' Reads every worksheet through the OLE DB provider and appends all of their rows to one
    ''' DataTable. After an error is shown it returns Nothing.
    ''' </summary>
    Public Function GetSupersetTable(ByVal xlsFilename As String) As DataTable
        Try
            Dim dt As New DataTable
            Dim conn As New OleDbConnection
            Dim adapter As New OleDbDataAdapter
            Dim sb As New System.Text.StringBuilder

            Dim builder As New OleDbConnectionStringBuilder
            builder.Provider = "Microsoft.Jet.OLEDB.4.0"
            builder.DataSource = xlsFilename
            ' HDR=NO makes the provider name the columns F1, F2 and so on, and treats the header
            ' row as data. IMEX=1 reads mixed-type columns as text.
            builder("Extended Properties") = "Excel 8.0;HDR=NO;IMEX=1"
            conn.ConnectionString = builder.ConnectionString
            conn.Open()

            Dim schemaTable As DataTable = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
            For Each schemaRow As DataRow In schemaTable.Rows
                ' Worksheet names end in "$", or in "$'" when quoted. Other schema entries are
                ' skipped.
                If schemaRow("TABLE_NAME").ToString.EndsWith("$") OrElse schemaRow("TABLE_NAME").ToString.EndsWith("$'") Then
                    ' One IIF is added per column in the sheet's column schema, turning
                    ' zero-length cells into NULL. Three columns give "IIF(LEN(F1)=0,NULL,F1)" and
                    ' so on up to F3, once the trailing comma is removed.
                    For columnIndex As Integer = 1 To conn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, schemaRow("TABLE_NAME").ToString, Nothing}).Rows.Count
                        sb.AppendFormat("IIF(LEN(F{0})=0,NULL,F{0}),", columnIndex)
                    Next
                    sb.Remove(sb.Length - 1, 1)
                    adapter.SelectCommand = New OleDbCommand("SELECT " & sb.ToString & " FROM [" & schemaRow("TABLE_NAME").ToString & "] ", conn)
                    ' Every sheet fills the same dt. The builder is then cleared so the next sheet
                    ' starts with an empty column list.
                    adapter.Fill(dt)
                    sb.Remove(0, sb.Length)
                End If
            Next

            conn.Close()
            conn.Dispose()
            Return dt
        Catch ex As Exception
            EarthSoft.Common.Message.Show(ex)
        End Try
        Return Nothing
    End Function

    Private Function CreateDataSet(ByVal superSet As DataTable) As DataSet
        Dim ds As New DataSet
        Dim sampleTable As New DataTable("sample")
        Dim resultTable As New DataTable("results")
        Dim batchTable As New DataTable("batch")
        ' -1 means that marker column has not been found yet.
        Dim break1 As Integer = -1
        Dim break2 As Integer = -1

        Try
            CreateSysSampleCode(superSet)

            Dim sampleRow, resultRow, batchRow As DataRow

            For columnIndex As Integer = 0 To superSet.Columns.Count - 1
                ' Row 0 holds the headers, with "#" removed and lower-cased, so "#Sample_Date"
                ' becomes "sample_date". The caller must pass at least one row.
                Dim columnName As String = superSet.Rows(0)(columnIndex).ToString.Replace("#", "").ToLower
                If columnName = "break_1" Then
                    break1 = columnIndex
                ElseIf columnName = "break_2" Then
                    break2 = columnIndex
                End If

                ' Columns before break_1 go to samples, columns between the markers to results,
                ' and columns after break_2 to batch; the markers themselves are dropped. With
                ' headers sys_sample_code, sample_date, break_1, result_value, break_2,
                ' analysis_date, break1 is 2 and break2 is 4. Samples then get columns 0 and 1,
                ' results get column 3, and batch gets column 5.
                If Not break1 = -1 And break2 = -1 Then
                    If columnName <> "break_1" Then
                        resultTable.Columns.Add(columnName)
                    End If
                ElseIf break2 <> -1 Then
                    If columnName <> "break_2" Then
                        batchTable.Columns.Add(columnName)
                    End If
                Else
                    sampleTable.Columns.Add(columnName)
                End If
            Next

            For rowIndex As Integer = 1 To superSet.Rows.Count - 1
                ' Data starts at row 1. A row whose first cell begins with a control character is
                ' skipped, but an empty first cell is kept.
                If superSet.Rows(rowIndex)(0).ToString.Length <= 0 OrElse Not Char.IsControl(CChar(superSet.Rows(rowIndex)(0).ToString)) Then
                    Dim row As DataRow = superSet.Rows(rowIndex)
                    ' Without a break_1 marker no row is split, so all three tables end empty.
                    If break1 = -1 Then
                        Exit For
                    End If

                    ' sample columns
                    sampleRow = sampleTable.NewRow
                    For i As Integer = 0 To break1 - 1
                        ' Columns named with "date" treat numeric cells as OLE Automation date
                        ' serials. Columns named with "time" keep only the time-of-day text, so
                        ' 0.5 becomes "12:00:00". Non-numeric or out-of-range values are copied
                        ' unchanged.
                        If sampleTable.Columns(i).ColumnName.Contains("date") Then
                            Dim dateValue As Double
                            If Double.TryParse(row(i).ToString, dateValue) Then
                                Try
                                    sampleRow(i) = DateTime.FromOADate(dateValue)
                                Catch ex As Exception
                                    sampleRow(i) = row(i)
                                End Try
                            Else
                                sampleRow(i) = row(i)
                            End If
                        ElseIf sampleTable.Columns(i).ColumnName.Contains("time") Then
                            Dim timeValue As Double
                            If Double.TryParse(row(i).ToString, timeValue) Then
                                Try
                                    sampleRow(i) = DateTime.FromOADate(timeValue).TimeOfDay.ToString
                                Catch ex As Exception
                                    sampleRow(i) = row(i)
                                End Try
                            Else
                                sampleRow(i) = row(i)
                            End If
                        Else
                            sampleRow(i) = row(i)
                        End If
                    Next
                    sampleTable.Rows.Add(sampleRow)

                    ' Result and batch rows are built only when break_2 exists. With only break_1,
                    ' the split yields sample rows alone.
                    If break2 <> -1 Then
                        ' result columns
                        resultRow = resultTable.NewRow
                        For i As Integer = break1 + 1 To break2 - 1
                            ' Shifts the sheet position to the results table's own numbering. With
                            ' break1 = 2, sheet column 3 lands in results column 0.
                            Dim index As Integer = i - (break1 + 1)
                            If resultTable.Columns(index).ColumnName.Contains("date") Then
                                Dim dateValue As Double
                                If Double.TryParse(row(i).ToString, dateValue) Then
                                    Try
                                        resultRow(index) = DateTime.FromOADate(dateValue)
                                    Catch ex As Exception
                                        resultRow(index) = row(i)
                                    End Try
                                Else
                                    resultRow(index) = row(i)
                                End If
                            ElseIf resultTable.Columns(index).ColumnName.Contains("time") Then
                                Dim timeValue As Double
                                If Double.TryParse(row(i).ToString, timeValue) Then
                                    Try
                                        resultRow(index) = DateTime.FromOADate(timeValue).TimeOfDay.ToString
                                    Catch ex As Exception
                                        resultRow(index) = row(i)
                                    End Try
                                Else
                                    resultRow(index) = row(i)
                                End If
                            Else
                                resultRow(index) = row(i)
                            End If
                        Next
                        resultTable.Rows.Add(resultRow)

                        ' batch columns
                        batchRow = batchTable.NewRow
                        For i As Integer = break2 + 1 To superSet.Columns.Count - 1
                            ' Same shift for batch. With break2 = 4, sheet column 5 lands in batch
                            ' column 0.
                            Dim index As Integer = i - (break2 + 1)
                            If batchTable.Columns(index).ColumnName.Contains("date") Then
                                Dim dateValue As Double
                                If Double.TryParse(row(i).ToString, dateValue) Then
                                    Try
                                        batchRow(index) = DateTime.FromOADate(dateValue)
                                    Catch ex As Exception
                                        batchRow(index) = row(i)
                                    End Try
                                Else
                                    batchRow(index) = row(i)
                                End If
                            ElseIf batchTable.Columns(index).ColumnName.Contains("time") Then
                                Dim timeValue As Double
                                If Double.TryParse(row(i).ToString, timeValue) Then
                                    Try
                                        batchRow(index) = DateTime.FromOADate(timeValue).TimeOfDay.ToString
                                    Catch ex As Exception
                                        batchRow(index) = row(i)
                                    End Try
                                Else
                                    batchRow(index) = row(i)
                                End If
                            Else
                                batchRow(index) = row(i)
                            End If
                        Next
                        batchTable.Rows.Add(batchRow)
                    End If
                End If
            Next
        Catch ex As Exception
            ' The error is rethrown, so the caller shows it and loads nothing from a partial split.
            Throw
        End Try

        ' Every sheet row adds a sample row and a batch row, so these tables repeat. Samples go
        ' through SelectDistinct keyed on sys_sample_code, and batches keyed on the six analysis
        ' columns. Result rows stay one per sheet row. The tables are renamed because LoadSuperset
        ' looks them up as sample, results and batch.
        ds.Tables.Add(SelectDistinct(sampleTable, New String() {"sys_sample_code"}))
        ds.Tables(0).TableName = "sample"
        ds.Tables.Add(resultTable)
        ds.Tables(1).TableName = "results"
        ds.Tables.Add(SelectDistinct(batchTable, New String() {"sys_sample_code", "lab_anl_method_name", "analysis_date", "total_or_dissolved", "test_type", "test_batch_type"}))
        ds.Tables(2).TableName = "batch"

        Return ds
    End Function

#End Region ' Superset

End Class
