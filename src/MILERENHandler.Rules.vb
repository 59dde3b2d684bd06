Imports EarthSoft.EDP

Partial Public Class MILERENHandler
    Inherits EddCustomHandler

#Region " ERR25 "

    'Lab Name Code, QC Level, Lab Sample ID, Lab Matrix Code and Dilution Factor 
    '(as per project requirements) is required if Analysis Location is not Field.
    Friend Sub ERR25(ByVal e As DataColumnChangeEventArgs)

        ' Analysis location "FI", in any case, means the lab fields are not needed, so earlier
        ' errors on them are cleared. A null analysis location counts as not "FI", so the fields
        ' are required.
        If (Not e.Row("analysis_location") Is DBNull.Value) AndAlso (e.Row("analysis_location").ToString.ToUpper.Equals("FI")) Then
            RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.RequiredField)
            RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.RequiredField)
            RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.RequiredField)
            RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.RequiredField)
            RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.RequiredField)
        Else
            'Does not affect if these values are filled in (incorporating Rule 491)
            If e.Row.IsNull("lab_name_code") Then
                ' Each field is toggled on its own, so filling it in clears an error raised by an
                ' earlier edit.
                AddError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.RequiredField)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.RequiredField)
            End If

            If e.Row.IsNull("qc_level") Then
                AddError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.RequiredField)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.RequiredField)
            End If

            If e.Row.IsNull("lab_sample_id") Then
                AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.RequiredField)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.RequiredField)
            End If

            If e.Row.IsNull("lab_matrix_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.RequiredField)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.RequiredField)
            End If

            If e.Row.IsNull("dilution_factor") Then
                AddError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.RequiredField)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.RequiredField)
            End If
        End If

    End Sub

#End Region

#Region " ERR27 "

    Friend Sub ERR27(ByVal e As DataColumnChangeEventArgs)

        With e.Row()

            ' Any datum field makes the start date required. If all of them are null, any earlier
            ' error is cleared.
            If (Not .Item("datum_value") Is DBNull.Value OrElse _
                    Not .Item("datum_unit") Is DBNull.Value OrElse _
                    Not .Item("step_or_linear") Is DBNull.Value OrElse _
                    Not .Item("datum_collection_method_code") Is DBNull.Value OrElse _
                    Not .Item("datum_desc") Is DBNull.Value) _
                    AndAlso .Item("datum_start_date") Is DBNull.Value Then
                AddError(e.Row, .Table.Columns("datum_start_date"), EddErrors.RequiredField)
            Else
                RemoveError(e.Row, .Table.Columns("datum_start_date"), EddErrors.RequiredField)
            End If
        End With

    End Sub

#End Region

#Region " ERR28 "

    Friend Sub ERR28(ByVal e As DataColumnChangeEventArgs)

        With e.Row
            ' A bottom-of-screen depth without a top-of-screen depth is an error. If both are
            ' null, there is no error.
            If (Not .Item("depth_to_bottom_of_screen") Is DBNull.Value) AndAlso (.Item("depth_to_top_of_screen") Is DBNull.Value) Then
                AddError(e.Row, .Table.Columns("depth_to_top_of_screen"), EddErrors.RequiredField)
            Else
                RemoveError(e.Row, .Table.Columns("depth_to_top_of_screen"), EddErrors.RequiredField)
            End If
        End With

    End Sub

#End Region

#Region " ERR29 "

    '''' This verification rule has been updated.. Change Request - 395
    '****************************************************************************
    'Coordinate System Description is required when one of the following 
    'Coordinate system reference fields is provided:  
    'Observation Date	Longitude	Latitude	Source Map Scale	Subcontractor Name or Code	Horizontal (X) Accuracy Value	
    'Horizontal (X) Accuracy Unit	Horizontal Coordinate Reference System Datum Code	Horizontal Collection Method Code	
    'Vertical (Z) Accuracy Value	Vertical (Z) Accuracy Unit	Vertical Coordinate Reference System Datum Code	
    'Vertical Coordinate Collection Method Code	Coordinate Verification Code	Reference Point	
    'Horizontal Coordinate Geometric Type Code	Horizontal Coordinate Data Rank
    '****************************************************************************
    Friend Sub ERR29(ByVal e As DataColumnChangeEventArgs)

        With e.Row
            ' Any one of these coordinate fields makes coord_sys_desc required. With none of them,
            ' any earlier error is cleared.
            If (Not .Item("observation_date") Is DBNull.Value) OrElse _
                (Not .Item("Longitude") Is DBNull.Value) OrElse _
                (Not .Item("Latitude") Is DBNull.Value) OrElse _
                (Not .Item("source_scale") Is DBNull.Value) OrElse _
                (Not .Item("subcontractor_name_code") Is DBNull.Value) OrElse _
                (Not .Item("horz_accuracy_value") Is DBNull.Value) OrElse _
                (Not .Item("horz_accuracy_unit") Is DBNull.Value) OrElse _
                (Not .Item("horz_datum_code") Is DBNull.Value) OrElse _
                (Not .Item("horz_collect_method_code") Is DBNull.Value) OrElse _
                (Not .Item("elev_accuracy_value") Is DBNull.Value) OrElse _
                (Not .Item("elev_accuracy_unit") Is DBNull.Value) OrElse _
                (Not .Item("elev_datum_code") Is DBNull.Value) OrElse _
                (Not .Item("elev_collect_method_code") Is DBNull.Value) OrElse _
                (Not .Item("verification_code") Is DBNull.Value) OrElse _
                (Not .Item("reference_point") Is DBNull.Value) OrElse _
                (Not .Item("geometric_type_code") Is DBNull.Value) OrElse _
                (Not .Item("rank") Is DBNull.Value) Then
                If .Item("coord_sys_desc") Is DBNull.Value Then
                    AddError(e.Row, .Table.Columns("coord_sys_desc"), EddErrors.RequiredField)
                Else
                    RemoveError(e.Row, .Table.Columns("coord_sys_desc"), EddErrors.RequiredField)
                End If
            Else
                RemoveError(e.Row, .Table.Columns("coord_sys_desc"), EddErrors.RequiredField)
            End If
        End With

    End Sub

#End Region

#Region " ERR30 "

    Friend Sub ERR30(ByVal e As DataColumnChangeEventArgs)

        With (e.Row)
            ' Lab or validator qualifiers need interpreted qualifiers to go with them.
            If (Not .Item("lab_qualifiers") Is DBNull.Value) OrElse (Not .Item("validator_qualifiers") Is DBNull.Value) Then
                If .Item("interpreted_qualifiers") Is DBNull.Value Then
                    AddError(e.Row, .Table.Columns("interpreted_qualifiers"), EddErrors.RequiredField)
                Else
                    RemoveError(e.Row, .Table.Columns("interpreted_qualifiers"), EddErrors.RequiredField)
                End If
            Else
                RemoveError(e.Row, .Table.Columns("interpreted_qualifiers"), EddErrors.RequiredField)
            End If
        End With

    End Sub

#End Region

#Region " ERR31 "

    Friend Sub ERR31(ByVal e As DataColumnChangeEventArgs)

        'Rule 319 (ERR31) has been updated to change the Start Depth and 
        'End Depth fields labels to Sample Top Depth and Sample Bottom Depth 
        'respectively. The end help text of the rule remains the same.

        With (e.Row)
            ' Either sample depth makes depth_unit required.
            If (Not .Item("start_depth") Is DBNull.Value) OrElse (Not .Item("end_depth") Is DBNull.Value) Then
                If .Item("depth_unit") Is DBNull.Value Then
                    AddError(e.Row, .Table.Columns("depth_unit"), EddErrors.RequiredField)
                Else
                    RemoveError(e.Row, .Table.Columns("depth_unit"), EddErrors.RequiredField)
                End If
            Else
                RemoveError(e.Row, .Table.Columns("depth_unit"), EddErrors.RequiredField)
            End If
        End With

    End Sub

#End Region

#Region " ERR32 "

    Friend Sub ERR32(ByVal e As DataColumnChangeEventArgs)

        With (e.Row)
            ' Here an empty string counts as missing, as well as DBNull, because both compare
            ' through ToString.
            If .Item("counting_error").ToString() <> String.Empty Then
                If .Item("uncertainty").ToString() = String.Empty Then
                    AddError(e.Row, .Table.Columns("uncertainty"), EddErrors.RequiredField)
                Else
                    RemoveError(e.Row, .Table.Columns("uncertainty"), EddErrors.RequiredField)
                End If
            Else
                RemoveError(e.Row, .Table.Columns("uncertainty"), EddErrors.RequiredField)
            End If
        End With

    End Sub

#End Region

#Region " EDGE_ERR04A "
    'Derives ID in format = SL##-nnxxaabbbb
    '** SL## from Sampling Location ID
    '** nn from Sample Type Code
    '** xx from Sample Date & Time
    '** aa from Sample Matrix Code
    '** bbbb from Ending Depth
    'This function must be for GARMETIX only 
    Private Sub ERR04A(ByVal e As DataColumnChangeEventArgs)
        ' This runs unless an Edge submission is being loaded. Both flags must be true to skip it.
        If Not IsLoading OrElse Not IsEdge Then
            With e.Row()
                Dim ssn As String = String.Empty
                Dim smc As String = String.Empty
                Dim dsd2 As DateTime
                Dim edSS As String

                If .Item("end_depth").ToString.Length Then
                    ' A numeric end_depth is scaled by 10 and printed as a whole number of at
                    ' least three digits: 2.5 gives "025" and 12.34 gives "123". A missing
                    ' end_depth becomes "X".
                    edSS = String.Format("{0:000}", CDbl(.Item("end_depth")) * 10)
                    If edSS.Length < 3 Then
                        If edSS.Length = 2 Then
                            edSS = "0" & edSS
                        Else
                            edSS = "00" & edSS
                        End If
                    End If
                Else
                    edSS = "X"
                End If
                If .Item("sample_type_code").ToString.Length Then
                    Select Case .Item("sample_type_code").ToString.ToUpper
                        Case "N"
                            'Original Sample
                            ssn = "S"
                        Case "FD"
                            'Blind Duplicate
                            ssn = "D"
                        Case "EB"
                            'Equipment Blank
                            ssn = "E"
                        Case "TB"
                            'Trip Blank
                            ssn = "T"
                        Case "FB"
                            'Field Blank
                            ssn = "F"
                        Case Else
                            ssn = .Item("sample_type_code").ToString.ToUpper
                    End Select
                End If
                If .Item("sample_matrix_code").ToString.Length Then
                    Select Case .Item("sample_matrix_code").ToString.ToUpper
                        Case "AQ"
                            'Aqueous Phase
                            smc = "A"
                        Case "SE"
                            'Sediment
                            smc = "D"
                        Case "WS"
                            'Standing Water
                            smc = "F"
                        Case "WG"
                            'Ground Water
                            smc = "G"
                        Case "SO"
                            'Soil
                            smc = "S"
                        Case "SQ"
                            'Sediment/Soil Liquid
                            smc = "M"
                        Case "WQ"
                            'Water Liquid
                            smc = "W"
                        Case Else
                            smc = .Item("sample_matrix_code").ToString.ToUpper
                    End Select
                End If
                ' SWMON locations never get a derived code, even when every input field is
                ' present.
                If Not .IsNull("task_code") AndAlso .Item("task_code").ToUpper = "SWMON" Then
                    'Do not derive a value for Sampling Locations with Task code SWMON.
                Else
                    If .Item("sys_sample_code").ToString.Length = 0 AndAlso _
                        .Item("sample_type_code").ToString.Length > 0 AndAlso _
                        .Item("sample_matrix_code").ToString.Length > 0 AndAlso _
                        .Item("sys_loc_code").ToString.Length > 0 AndAlso _
                        .Item("sample_date").ToString.Length > 0 AndAlso _
                        DateTime.TryParse(.Item("sample_date").ToString, dsd2) Then
                        ' The code is the location, the type letter, the sample date as MMddyy,
                        ' the matrix letter and the depth part. For example MW01, N, WG and 2.5
                        ' give "MW01S" plus six date digits plus "G025". Codes not in the tables
                        ' are kept uppercased rather than shortened.
                        Dim newssc As String = String.Format("{0}{1}{2}{3}{4}", .Item("sys_loc_code"), ssn, dsd2.ToString("MMddyy"), smc, edSS)
                        .Item("sys_sample_code") = newssc
                        'sync   Water_Level_and_Purge - SampleSPMHandler has more complicated logic - a simplified copy used here to update any records that are adjacent
                        Dim selectWLPz As String = String.Format("sys_loc_code = '{0}' and sys_sample_code is null", .Item("sys_loc_code").ToString.Replace("'", "''"))
                        Dim rowsWLPz() As DataRow = WaterLevel_Purge.Select(selectWLPz)
                        For Each wlpRow As DataRow In rowsWLPz
                            wlpRow.Item("sys_sample_code") = newssc
                            wlpRow.Item("sample_date") = dsd2
                        Next
                    ElseIf IsEdge AndAlso Not .IsNull("sys_sample_code") AndAlso
                        Not .IsNull("sys_loc_code") AndAlso
                        Not .IsNull("sample_date") AndAlso
                        _formatDefinition.Tables.Contains("SampleSPM_v1") AndAlso
                        _formatDefinition.Tables("SampleSPM_v1").Select($"sys_sample_code='{ .Item("sys_sample_code").ToString.Replace("'", "''")}'").Length = 0 AndAlso
                        DateTime.TryParse(.Item("sample_date").ToString, dsd2) Then
                        'This is to handle updating the sys_sample_code for rows already in the database
                        Dim sscOld = .Item("sys_sample_code").ToString
                        ' A code that is already set is rebuilt only for Edge, and only when
                        ' SampleSPM_v1 has no row with the old code. Purge rows holding the old
                        ' code are moved to the new one so the link is not lost.
                        Dim newssc As String = String.Format("{0}{1}{2}{3}{4}", .Item("sys_loc_code"), ssn, dsd2.ToString("MMddyy"), smc, edSS)
                        .Item("sys_sample_code") = newssc
                        'sync   Water_Level_and_Purge - SampleSPMHandler has more complicated logic - a simplified copy used here to update any records that are adjacent
                        Dim selectWLPz As String = String.Format("sys_loc_code = '{0}' and sys_sample_code = '{1}'", .Item("sys_loc_code").ToString.Replace("'", "''"), sscOld.Replace("'", "''"))
                        Dim rowsWLPz() As DataRow = WaterLevel_Purge.Select(selectWLPz)
                        For Each wlpRow As DataRow In rowsWLPz
                            wlpRow.Item("sys_sample_code") = newssc
                            wlpRow.Item("sample_date") = dsd2
                        Next
                    End If
                End If
            End With
        End If
    End Sub

#End Region

#Region " EDGE_ERR01 "

    Private Sub EDGE_ERR01(ByVal e As DataColumnChangeEventArgs)

        If IsEdge Then
            Dim row As DataRow = e.Row
            Dim result_value As Double
            Try
                'MDRL in the dt_action_level_parameter table for an AL code is the "Warning Detection Limit" for EDGE.

                'If any of these are missing or have empty values, then can't make the comparison, so this check doesn't need to run
                If Not _formatDefinition.package.Tables.Contains("dt_action_level_parameter") OrElse Not _formatDefinition.package.Tables.Contains("rt_unit_conversion_factor") _
                    OrElse _formatDefinition.package.Tables("dt_action_level_parameter").Rows.Count = 0 OrElse actionLevelsList.Count = 0 OrElse row.IsNull("cas_rn") OrElse row.IsNull("result_value") OrElse row.IsNull("result_unit") _
                    OrElse Not Double.TryParse(row.Item("result_value").ToString(), result_value) Then
                    ' The warning check cannot run if a lookup table is missing or empty, if there
                    ' are no action levels, or if cas_rn, result_value or result_unit is null or
                    ' non-numeric. In those cases any earlier flag is cleared.
                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.DataValueOutOfRange)
                Else
                    Dim cas_rn As String = row.Item("cas_rn").ToString().Trim()

                    Dim result_unit As String = row.Item("result_unit").ToString().Trim()
                    ' Each action level's Location is compared against it without regard to case.
                    Dim sys_loc_code As String = row.Item("sys_loc_code").ToString().Trim()

                    'Get correct action level code
                    Dim hasMoreThanOneActionLevel = False
                    ' A non-blank Location on the first action level means the levels are chosen
                    ' per location. Otherwise the first level's code applies to every row.
                    If actionLevelsList(0).Location IsNot Nothing AndAlso actionLevelsList(0).Location.Trim() <> String.Empty Then
                        hasMoreThanOneActionLevel = True
                    End If

                    Dim actionLevelCode As String = String.Empty
                    If hasMoreThanOneActionLevel Then
                        If sys_loc_code <> String.Empty Then
                            For Each iAL As ActionLevel In actionLevelsList
                                If iAL.Location.ToUpper() = sys_loc_code.ToUpper() Then
                                    actionLevelCode = iAL.Code
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        actionLevelCode = actionLevelsList(0).Code
                    End If

                    ' If no action level matches this location, there is nothing to compare
                    ' against, so the flag is cleared.
                    If actionLevelCode = String.Empty Then
                        RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.DataValueOutOfRange)
                        Return
                    End If

                    If Edge_AnalyticMethod.Length > 0 Then
                        Edge_AnalyticMethod.Replace("'", "''")
                    End If

                    Dim filter As String = String.Format("param_code='{0}' and action_level_code='{1}' " & _
                                                          "and (warning_level is not null or warning_level_min is not null) and unit is not null and LEN(unit) > 0 ", cas_rn.Replace("'", "''"), actionLevelCode.Replace("'", "''"))

                    ' Only rows that have a non-empty unit and at least one warning bound are
                    ' considered. Only the first matching row is used.
                    Dim rows() As DataRow = _formatDefinition.package.Tables("dt_action_level_parameter").Select(filter)
                    If rows.Length > 0 Then
                        Dim alRow As DataRow = rows(0)
                        'Found a action_level for the parameter
                        If result_unit.ToLower() <> alRow.Item("unit").ToString.ToLower() Then
                            'convert units
                            filter = String.Format("reported_unit='{0}' and target_unit='{1}'", result_unit.Replace("'", "''"), alRow.Item("unit").ToString.Replace("'", "''"))
                            ' The factor is looked up by the exact reported_unit and target_unit
                            ' pair and multiplied into the result. For example, 500 with a factor
                            ' of 0.001 becomes 0.5. If no factor row exists, the result is not
                            ' flagged.
                            Dim reportedRows() As DataRow = _formatDefinition.package.Tables("rt_unit_conversion_factor").Select(filter)
                            If reportedRows.Length > 0 Then
                                Dim convertFactor As Double = Double.Parse(reportedRows(0).Item("conversion_factor").ToString())
                                result_value *= convertFactor
                            Else
                                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.DataValueOutOfRange)
                                Return
                            End If
                        End If

                        'Flag the result when it falls outside the warning levels
                        If (Not alRow.IsNull("warning_level")) AndAlso (Not alRow.IsNull("warning_level_min")) Then
                            Dim warning As Double = Double.Parse(alRow.Item("warning_level").ToString())
                            Dim warning_min As Double = Double.Parse(alRow.Item("warning_level_min").ToString())

                            ' Both bounds are inclusive. With a minimum of 1 and a warning level
                            ' of 10, a result of 10 passes and 10.01 is flagged.
                            If result_value <= warning AndAlso result_value >= warning_min Then
                                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.DataValueOutOfRange)
                                Return
                            End If
                        ElseIf Not alRow.IsNull("warning_level") Then
                            Dim warning As Double = Double.Parse(alRow.Item("warning_level").ToString())
                            If result_value <= warning Then
                                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.DataValueOutOfRange)
                                Return
                            End If
                        ElseIf Not alRow.IsNull("warning_level_min") Then
                            Dim warning_min As Double = Double.Parse(alRow.Item("warning_level_min").ToString())
                            If result_value >= warning_min Then
                                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.DataValueOutOfRange)
                                Return
                            End If
                        Else
                            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.DataValueOutOfRange)
                            Return
                        End If


                        ' This is reached only when the converted result lies outside the warning
                        ' bounds that exist.
                        AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.DataValueOutOfRange)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.DataValueOutOfRange)
                    End If
                End If
            Catch ex As Exception
                ' Any failure, such as an unparseable factor or warning level, clears the flag
                ' instead of raising an error.
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.DataValueOutOfRange)
            End Try
        End If

    End Sub

#End Region

#Region " EDGE_ERR02 "

    Private Sub EDGE_ERR02(ByVal e As DataColumnChangeEventArgs)
        If Not IsLoading OrElse Not IsEdge Then
            Dim row As DataRow = e.Row
            Dim iEC As Double
            ' Soil samples need start depth, end depth and depth unit, because all three go into
            ' the code. Other matrices only need a location and a matrix.
            If Not IsCommentRow(e.Row) AndAlso IsEdge AndAlso _
                Not row.IsNull("sys_loc_code") AndAlso Not row.IsNull("sample_matrix_code") AndAlso _
                (row.Item("sample_matrix_code").ToString.ToUpper <> "SO" OrElse _
                 (Not row.IsNull("start_depth") AndAlso Not row.IsNull("end_depth") AndAlso Not row.IsNull("depth_unit"))) Then


                Dim taskcode As String = row.Item("task_code").ToString
                Dim tcParameters As String
                ' The number wanted comes from the text between the first "{" and "}" of
                ' task_code, so "GW{3}" gives "3". A "{" at position 0 is not recognised, and in
                ' that case "1" is used.
                If taskcode.IndexOf("{") > 0 AndAlso taskcode.IndexOf("}") > 0 Then
                    tcParameters = taskcode.Substring(taskcode.IndexOf("{") + 1, taskcode.IndexOf("}") - taskcode.IndexOf("{") - 1)
                Else
                    tcParameters = "1"
                End If

                Dim sampleLocation As String = row.Item("sys_loc_code").ToString
                ' This collects the existing "<location>-e..." codes at this location. Soil and
                ' non-soil samples are numbered separately, and the row being edited is left out.
                Dim edgeSamples As DataRow() = row.Table.Select(String.Format("sys_sample_code like '{0}-e%' and sys_loc_code='{0}'", sampleLocation.Replace("'", "''")))
                If edgeSamples.Length > 0 Then
                    Dim len As Integer = sampleLocation.Length + "-e".Length
                    Dim maxSoilNumber = 0
                    Dim maxNOsoil = 0
                    For Each edgeSam As DataRow In edgeSamples
                        If Not edgeSam.Equals(e.Row) Then
                            If edgeSam.Item("sample_matrix_code").ToString.ToUpper = "SO" Then
                                Dim sysSampleCode As String = edgeSam.Item("sys_sample_code").ToString
                                Dim temp As Integer
                                ' A soil code such as "MW01-e2(0-5ft)" yields the number between
                                ' the "-e" prefix and "(", or everything after the prefix when
                                ' it has no "(". A non-soil code such as "MW01-e4" yields
                                ' everything after the prefix.
                                If Integer.TryParse(sysSampleCode.Substring(len).Split("("c)(0), temp) Then
                                    If temp > maxSoilNumber Then
                                        maxSoilNumber = temp
                                    End If
                                End If
                            Else
                                Dim sysSampleCode As String = edgeSam.Item("sys_sample_code").ToString
                                Dim temp As Integer
                                If Integer.TryParse(sysSampleCode.Substring(len), temp) Then
                                    If temp > maxNOsoil Then
                                        maxNOsoil = temp
                                    End If
                                End If
                            End If
                        End If
                    Next
                    If row.Item("sample_matrix_code").ToString.ToUpper = "SO" Then
                        ' The next soil number follows the highest existing one and includes the
                        ' depth range. With a highest of 2, start 0, end 5 and unit ft, the code
                        ' is "MW01-e3(0-5ft)".
                        row.Item("sys_sample_code") = String.Format("{0}-e{1}({2}-{3}{4})", sampleLocation, maxSoilNumber + 1, row.Item("start_depth").ToString, row.Item("end_depth").ToString, row.Item("depth_unit").ToString)
                    Else
                        ' The number from task_code is used only for the first non-soil code this
                        ' handler assigns, and only if it is above the existing highest number.
                        ' Otherwise the highest number plus 1 is used. With e1 and e2 present and
                        ' "{5}", the codes are e5 and then e6.
                        If Integer.TryParse(tcParameters, iEC) AndAlso _groundwaterCount = 0 And iEC > maxNOsoil Then
                            row.Item("sys_sample_code") = String.Format("{0}-e{1}", sampleLocation, iEC)
                            _groundwaterCount = _groundwaterCount + 1
                        Else
                            row.Item("sys_sample_code") = String.Format("{0}-e{1}", sampleLocation, maxNOsoil + 1)
                        End If
                    End If
                Else
                    If row.Item("sample_matrix_code").ToString.ToUpper = "SO" Then
                        row.Item("sys_sample_code") = String.Format("{0}-e1({1}-{2}{3})", sampleLocation, row.Item("start_depth").ToString, row.Item("end_depth").ToString, row.Item("depth_unit").ToString)
                    Else
                        If Integer.TryParse(tcParameters, iEC) Then
                            row.Item("sys_sample_code") = String.Format("{0}-e{1}", sampleLocation, iEC)
                        Else
                            row.Item("sys_sample_code") = String.Format("{0}-e1", sampleLocation)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

#End Region

#Region " EDGE_ERR05 "

    Private Sub EDGE_ERR05(ByVal e As DataColumnChangeEventArgs)

        With e.Row()

            If IsEdge Then
                ' The required-field error is always cleared. This rule raises at most a
                ' recommended-field warning.
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.RequiredField)

                ' A null result is accepted when there is a quantitation limit, the qualifier is
                ' "<" and detect_flag is "N".
                If Not .IsNull("result_value") OrElse _
                    (.IsNull("result_value") AndAlso (Not .IsNull("quantitation_limit")) AndAlso _
                    .Item("qualifier").ToString.ToUpper = "<" AndAlso .Item("detect_flag").ToString.ToUpper = "N") Then
                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.RecommendedField)
                ElseIf Not .IsNull("result_value") OrElse _
                    (.IsNull("result_value") AndAlso (Not .IsNull("quantitation_limit")) AndAlso _
                     .Item("qualifier").ToString.ToUpper = ">" AndAlso .Item("detect_flag").ToString.ToUpper = ">") Then
                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.RecommendedField)
                Else
                    AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.RecommendedField)
                End If
            End If
        End With

    End Sub

#End Region

#Region " EDGE_ERR06 "
    'This verification rule has been updated.. Change Request - 199
    'If the value provided for the field Sampling Location ID (DT_Sampling_Location.Sys_Loc_Code)
    'is found as a value in the field Location ID (SOLRELIX_Location.Location_ID) from the SOLRELIX_Location 
    'Table in the Project, then derive the Historical Reference Elevation value from the Top Casing 
    'Elevation (SOLRELIX_Location.Top_Casing_Elev) field from the SOLRELIX_Location Table.
    Private Sub EDGE_ERR06(ByVal e As DataColumnChangeEventArgs)
        With e.Row()
            If IsEdge Then
                ' The first matching location supplies the elevation. If nothing matches, the
                ' value is set to null so an old elevation does not survive a change of location.
                Dim rows = EPAR2LOC_v1.Select(String.Format("sys_loc_code='{0}'", .Item("sys_loc_code").ToString.Replace("'", "''")))
                If rows.Length > 0 Then
                    .Item("historical_reference_elev") = rows(0).Item("top_casing_elev")
                Else
                    .Item("historical_reference_elev") = DBNull.Value
                End If
            End If
        End With
    End Sub

#End Region

#Region " EDGE_ERR010 "
    'Derive the End Depth with value '0' for each value provided for the Segment Type field = 'PROTECTIVE_COVER'
    Private Sub EDGE_ERR010(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        ' The segment type must equal segment_PROTECTIVE_COVER exactly, including case.
        If Not IsCommentRow(e.Row) AndAlso IsEdge AndAlso Not row.IsNull("sys_loc_code") AndAlso Not row.IsNull("segment_type") _
           AndAlso (row.Item("segment_type").ToString = segment_PROTECTIVE_COVER) Then
            ' The value is stored as the text "0".
            row.Item("end_depth") = "0"
        End If
    End Sub

#End Region

#Region " EDGE_ERR11 "
    'This derivation rule has been updated.. Change Request - 292
    'Populates the Outer Diameter column on the Well Construction Table.
    '- Derive the Outer Diameter by adding 0.05 to the values provided in the Inner Diameter field 
    '  for the segment types
    '   1. segment_type like '*_CAP'
    '   2. SOLID_WELL_RISER                
    '   3. PROTECTIVE_COVER                   
    '   4. SCREEN               

    Private Sub EDGE_ERR11(ByVal e As DataColumnChangeEventArgs)
        Dim iInnerdia As Double
        Dim row As DataRow = e.Row
        If Not IsCommentRow(e.Row) AndAlso _
           IsEdge AndAlso Not row.IsNull("sys_loc_code") AndAlso _
           Not row.IsNull("segment_type") Then
            Dim outrdia As String = String.Empty
            Dim sysLocId As String = row.Item("sys_loc_code").ToString
            ' Patterns without '*' match the segment type exactly. Only "*_CAP" acts as a
            ' wildcard.
            For Each newRow As DataRow In row.Table.Select(String.Format("(segment_type like '*_CAP' or " & _
                                                                             "segment_type like 'SOLID_WELL_RISER' or " & _
                                                                             "segment_type like 'PROTECTIVE_COVER' or " & _
                                                                             "segment_type like 'SCREEN')  and sys_loc_code='{0}'", _
                                                                             sysLocId.Replace("'", "''")))
                'newRow is an existing row other that the current row (e.Row), so it should be a row that has been changed
                If (newRow.Equals(e.Row) = False) Then
                    ' Only rows other than the one being edited are updated. Rows with a null or
                    ' non-numeric inner_diameter keep their outer_diameter.
                    If (newRow.Item("inner_diameter") IsNot DBNull.Value) AndAlso
                        Double.TryParse(CType(newRow.Item("inner_diameter"), String), iInnerdia) Then
                        ' An inner diameter of 2 gives an outer diameter of 2.05.
                        newRow.Item("outer_diameter") = iInnerdia + 0.05
                    End If
                End If
            Next
        End If
    End Sub
#End Region

#Region " EDGE_ERR12 "
    'This derivation rule has been updated.. Change Request - 292
    ' Derivation rule 12 - for every sample location where the value in the 
    ' Ending Depth field is blank and the Depth field is blank, 
    ' set Depth equal to the max value of Ending Depth
    ' where Sampling Location ID = current record's Location ID value
    Private Sub EDGE_ERR12(ByVal e As DataColumnChangeEventArgs, ByVal endDepthColumn As String)

        Dim row As DataRow = e.Row
        ' This derives Depth only when both Depth and the given end-depth column are null on this
        ' row.
        If IsEdge AndAlso row.IsNull("Depth") AndAlso _
           Not row.IsNull("sys_loc_code") AndAlso row.IsNull(endDepthColumn) Then
            'get all the rows from the Location ID of this row 
            'and get the deepest end depth column (start with -1)
            Dim end_depth As Double = -1
            Dim temp As Double
            ' The whole table is scanned, and locations are matched without regard to case. The
            ' starting value of -1 lets a deepest end depth of 0 still be written.
            For Each newRow As DataRow In e.Row.Table.Select()
                If Not IsCommentRow(newRow) AndAlso newRow.Item("sys_loc_code").ToString.ToUpper = row.Item("sys_loc_code").ToString.ToUpper _
                    AndAlso (Not newRow.IsNull(endDepthColumn) AndAlso Double.TryParse(newRow.Item(endDepthColumn).ToString, temp) AndAlso temp > end_depth) Then
                    end_depth = temp
                End If
            Next
            ' With end depths of 3 and 7.5 at this location, Depth becomes 7.5. If no row has a
            ' numeric end depth, Depth stays null.
            If end_depth >= 0 Then
                row.Item("Depth") = end_depth
            End If
        End If
    End Sub
#End Region


#Region " EDGE_ERR07 "
    'Rule 192 (ERR07) has been updated in as part of Change request - 21. 
    'The verification logic has also been updated to delete all the Field 
    '   values of a segment type when any Field values of the segment type 
    '   are not Null from record to record. 
    'DT_Sampling_Location table
    '   Start_Depth
    '       For the End_Cap record with a given sys_loc_code, check the value of the Start Depth field. 
    '       Propogate the start depth value to all the Top_Of_Cap records for that sys_loc_code. If there is 
    '           no End_Cap record for a given sambling location, then do not derive for the associated Top_Of_Cap 
    '           record.
    '   End_Depth
    '       For every Top_Of_Cap record for sys_loc_code, check the value of the Start_Depth field and propogate it's value into the End_Depth + 0.05 field of the Top_Of_Cap record for the same sys_loc_code. 
    '       If the start_depth value is not null then Populate the Depth_Unit value from the Start_Depth for the same Top_Of_Cap record.

    'when change the end depth on the end cap, change the top_of_cap start depth 
    'and when you change the start in the Top_of_Cap, you need to change the same as above.
    'This is done by matching the sys_loc_code from earlier.
    Private Sub EDGE_ERR07(ByVal e As DataColumnChangeEventArgs, ByVal Field1 As String, ByVal Field2 As String, ByVal isend As String)

        With e.Row()
            If IsCommentRow(e.Row) = False Then
                If IsEdge = True AndAlso Not .IsNull("sys_loc_code") AndAlso Not .IsNull("segment_type") Then
                    Dim sdSTC As String = String.Empty
                    Dim sdSTU As String = String.Empty

                    'find the column with has the correct sys_loc_code that need to be moved from END_CAP or PROTECTIVE_COVER to TOP_OF_CAP
                    Dim sysLocId As String = .Item("sys_loc_code").ToString
                    ' This takes start_depth and depth_unit from another row of segment type
                    ' Field2 at the same location. If there are several such rows, the last one in
                    ' Select order wins.
                    For Each newRow As DataRow In .Table.Select(String.Format("sys_loc_code='{0}'", _
                                                                                    sysLocId.Replace("'", "''")))
                        'newRow is an existing row other that the current row (e.Row), so it should be a row that has been changed
                        If newRow.Equals(e.Row) = False AndAlso newRow.Item("segment_type").ToString = Field2 Then
                            sdSTC = newRow.Item("start_depth").ToString
                            sdSTU = newRow.Item("depth_unit").ToString
                        End If
                    Next

                    'with the correct sys_loc_code in place, modify the TOP_OF_CAP to have them same as the one 
                    'on the New Row with the Field2
                    Dim sysLocIdTop As String = .Item("sys_loc_code").ToString
                    For Each newRow As DataRow In .Table.Select(String.Format("segment_type = '{1}' and sys_loc_code='{0}'", _
                                                                                    sysLocIdTop.Replace("'", "''"), Field1))
                        ' If isend is "end_depth", the copied start depth goes into end_depth of
                        ' the Field1 rows. Otherwise it goes into their start_depth.
                        If isend = "end_depth" Then
                            newRow.Item("end_depth") = sdSTC
                        Else
                            'row for top of cap
                            newRow.Item("start_depth") = sdSTC
                            ' TOP_OF_CAP rows also take the unit and an end depth 0.05 below the
                            ' start, so a start of 1.2 gives 1.25. A non-numeric start leaves
                            ' end_depth unchanged.
                            If Field1 = segment_TOP_OF_CAP Then
                                'when the field is going to 0.05, well, reassign this to 0.05 more than the this row
                                newRow.Item("depth_unit") = sdSTU
                                Dim start As Double
                                If Double.TryParse(sdSTC, start) Then
                                    newRow.Item("end_depth") = start + 0.05
                                End If
                            ElseIf Field1 = segment_END_CAP Then
                                'This is going top end_cap
                                Dim start As Double
                                If Double.TryParse(sdSTC, start) Then
                                    newRow.Item("end_depth") = start + 0.05
                                End If
                            End If
                        End If
                    Next


                End If
            End If
        End With

    End Sub


#End Region

#Region " EDGE_ERR08 "
    'This derivation rule has been updated.. Change Request - 292
    ' - when a value is entered into the Diameter U8 ('SOLID_WELL_RISER'.Diameter_U8)
    ' field for a record where ELT1.Segment_Type value = 'SOLID_WELL_RISER', then 
    ' check for a record in ELT1 (ELT1 table) where the Segment_Type value in ELT1 = '* CAP' (includes
    ' all segment types that end with CAP (i.e. END_CAP, PROTECTIVE_CAP and 
    ' TOP_OF_CAP) and the Start_Depth field is != '-'. For such a record populate the End_Depth field value
    ' as ELT1.Start_Depth + 0.05. If this new value for End_Depth results in a value 
    ' at or below the existing value in the End_Depth field for the same sampling
    ' location, then perform the derivation regrardless of the existing value in the Screen Length field. 
    ' Also populate the ELT1.Diameter_U8 field with the value populated in the
    ' SOLID_WELL_RISER.Diameter_U8 field value for the same sampling location.
    Private Sub EDGE_ERR08(ByVal e As DataColumnChangeEventArgs)

        Dim depthUnit As String = String.Empty

        With e.Row()
            If IsCommentRow(e.Row) = False Then
                If IsEdge = True AndAlso Not .IsNull("sys_loc_code") AndAlso Not .IsNull("segment_type") AndAlso Not .IsNull("start_depth") Then
                    '1. If there is a SOLID_WELL_RISER in the same sys_loc_code
                    '1a.get depthUnit from SOLID_WELL_RISER to use when modifying the TOP_OF_CAP in the correct sys_loc_code!
                    Dim rowwellr() As DataRow = wellConstruction.Select(String.Format("segment_type like 'SOLID_WELL_RISER' and sys_loc_code='{0}'", .Item("sys_loc_code").ToString.Replace("'", "''")))
                    ' The diameter_unit of the first SOLID_WELL_RISER at this location is written
                    ' to the cap rows. If there is no riser, or its unit is null, an empty string
                    ' is written.
                    If rowwellr.Length > 0 AndAlso rowwellr(0).Item("diameter_unit") IsNot DBNull.Value Then
                        depthUnit = rowwellr(0).Item("diameter_unit").ToString()
                    End If

                    'find the column with have the same sys_loc_code that need to be modified Group = END_CAP, PROTECTIVE_COVER, TOP_OF_CAP
                    Dim sdSTC As String = String.Empty
                    Dim epc As Double
                    Dim sysLocId As String = .Item("sys_loc_code").ToString
                    ' The '*' in the pattern matches any segment type ending in "_CAP" at this
                    ' location, such as END_CAP or TOP_OF_CAP.
                    For Each newRow As DataRow In .Table.Select(String.Format("segment_type like '*_CAP' and sys_loc_code='{0}'", _
                                                                                   sysLocId.Replace("'", "''")))
                        'newRow is an existing row other that the current row (e.Row), so it should be a row that has been changed
                        If newRow.Equals(e.Row) = False AndAlso newRow.Item("start_depth") IsNot DBNull.Value Then
                            If Double.TryParse(newRow.Item("start_depth"), epc) AndAlso Not newRow.Item("start_depth") = "-" Then
                                ' The end depth is set 0.05 below the start, so a start of 3 gives
                                ' 3.05. The row being edited is not changed here.
                                newRow.Item("end_depth") = epc + 0.05
                                newRow.Item("diameter_unit") = depthUnit
                            End If
                        End If
                    Next
                End If
            End If
        End With

    End Sub

#End Region

End Class
