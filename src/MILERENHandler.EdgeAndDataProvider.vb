' Rules run on column and row changes for the handler's tables. One screens a numeric result
' against action-level criteria by comparing it with the latest results for the same parameter,
' location and remark. Three well calculations each read a column the one before writes: depths
' give length_of_water_column, which gives well_volume, which gives purge_vol_calc. DRP_CrossCheck
' links or unlinks every other table's data_provider column to EPAR2DPR_v1 only when data rows
' first appear or all disappear, and swaps the column's lookup out and back. IsEmptyRow and
' IsCommentRow decide what counts as a data row.
Imports EarthSoft.EDP
Imports EarthSoft.Common

Partial Public Class MILERENHandler
    Inherits EddCustomHandler

#Region "Variable Declarations"

#End Region

#Region "EDGE FUNCTIONS"

    ''' <summary>
    ''' The intended purpose of this edge function is to provide the API with a means
    ''' to check for conformance to "action level"-type screening criteria.
    ''' </summary>
    Private Sub EDGE_ERR09(e As System.Data.DataColumnChangeEventArgs)
        ' Screening runs only when IsEdge is set; otherwise the row's error state is left as it
        ' is.
        If IsEdge Then
            Dim dr As DataRow = e.Row
            Try
                '-- Short Circuit.  No action levels or no value to screen:
                '   clear the error and do not attempt any further logic.
                Dim resultValue As Double
                ' A missing or empty action-level table, a null cas_rn, or a null or non-Double
                ' result_value removes error 16 on result_value and stops, so a row that can't be
                ' screened never keeps an earlier flag.
                If Not _formatDefinition.package.Tables.Contains("dt_action_level_parameter") OrElse
                  _formatDefinition.package.Tables("dt_action_level_parameter").Rows.Count = 0 OrElse
                  dr.IsNull("cas_rn") OrElse dr.IsNull("result_value") OrElse
                  Not Double.TryParse(dr("result_value").ToString, resultValue) Then
                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), CType(16, EddErrors)) '-- NULLs and tables mis-named
                    Exit Sub
                End If

                Dim cas_rn As String = dr("cas_rn").ToString.Trim
                Dim units As String = dr("result_unit").ToString.Trim
                ' A null result_date makes this cast throw; the Catch below then removes error 16,
                ' so such rows are never flagged.
                Dim rdate As Date = dr("result_date")
                Dim remark As String = dr("remark").ToString.Trim
                Dim sys_loc_code As String = dr("sys_loc_code").ToString.Trim

                ' locRecs counts rows already compared in the loop below and holds back flagging
                ' until the third one.
                Dim locRecs As Integer = 0 '-- added this to make it easier to read.

                '-- Get Action Level --------------------------------------
                '   Does not support a mix of AL with location and AL sans location.
                '   i.e. Par that has two AL, one with loc code and one without will never pass
                Dim Loc_Exists As Boolean = False
                Dim computed_AL_code As String = ""
                ' Only the first entry of actionLevelsList decides whether codes are matched by
                ' location; with a blank first location its code applies to every row. An empty
                ' list throws here and ends in the Catch.
                If actionLevelsList(0).Location IsNot Nothing AndAlso actionLevelsList(0).Location.Trim <> "" Then
                    Loc_Exists = True
                End If
                If Loc_Exists Then
                    '-- We have the location in the control file
                    '   Get the code
                    If sys_loc_code <> "" Then
                        '-- Result row has an sys_loc_code, try to get the code
                        For Each al As ActionLevel In actionLevelsList
                            ' Location is matched case-insensitively against the trimmed
                            ' sys_loc_code and the first match wins; a blank sys_loc_code leaves
                            ' the code empty.
                            If al.Location.ToUpper = sys_loc_code.ToUpper Then
                                computed_AL_code = al.Code
                                Exit For
                            End If
                        Next
                    End If
                Else
                    computed_AL_code = actionLevelsList(0).Code
                End If
                If computed_AL_code = "" Then
                    '-- No action level code found: nothing to screen
                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), CType(16, EddErrors))
                    Exit Sub
                End If

                ' Single quotes are doubled so values can sit inside the DataTable.Select
                ' literals, e.g. O'X becomes 'O''X'. Only parameter rows with an action_level or a
                ' note are kept, and the first one found is used.
                Dim al_where As String = String.Format("param_code='{0}' and action_level_code='{1}' and (action_level is not null or action_level_note is not null)  ", cas_rn.Replace("'", "''"), computed_AL_code.Replace("'", "''"))
                Dim AL_rows As DataRow() = _formatDefinition.package.Tables("dt_action_level_parameter").Select(al_where)
                '------------------------------------------------------------------
                If AL_rows.Length > 0 Then
                    'Get Action Level
                    Dim AL_row As DataRow = AL_rows(0)

                    ' A parameter row with only one of action_level and action_level_note passes
                    ' the filter above but ends here with error 16 removed.
                    If (Not AL_row.IsNull("action_level")) AndAlso (Not AL_row.IsNull("action_level_note")) Then

                        ' A non-numeric action_level makes Double.Parse throw, and the Catch
                        ' removes error 16.
                        Dim actionLevel As Double = Double.Parse(AL_row("action_level").ToString)
                        Dim actionLevelNote As String = AL_row("action_level_note").ToString

                        ' resultValue1 starts at 0, so the first comparison is against zero:
                        ' numerically it passes only when the first value's magnitude is below
                        ' actionLevel, and as a percentage any nonzero value gives 100.
                        Dim resultValue1 As Double = 0.0
                        Dim nSelectedRows As Integer = 0
                        ' History is the EPAR2FRES_v1 rows with the same cas_rn, sys_loc_code and
                        ' remark, newest result_date first, so the loop walks back in time. With
                        ' fewer than two, no error is added or removed.
                        Dim qfd_rows As DataRow() = EPAR2FRES_v1.Select(String.Format("cas_rn ='{0}' and sys_loc_code='{1}' and remark='{2}' ", cas_rn.Replace("'", "''"), sys_loc_code.Replace("'", "''"), remark.Replace("'", "''")), "result_date DESC")

                        '-- Screen only if there are at least 2 consective values (i.e. space exists for comparison)
                        If qfd_rows.Length > 1 Then
                            Dim resultValue2 As Double = 0.0

                            '-------------------------
                            'Compare to Previous Result
                            '-------------------------
                            For Each fresRow As DataRow In qfd_rows
                                'Process This Result

                                resultValue2 = Double.Parse(fresRow("result_value").ToString)

                                ' actionLevelNote has the % operator
                                If actionLevelNote.ToLower.Contains("%") And Not actionLevelNote.ToLower.Contains("<") Then
                                    ' Percent change between the newer value and this older one,
                                    ' relative to the older: e.g. 10 then 8 gives abs(2 / 8 × 100)
                                    ' = 25, counted when actionLevel is above 25. A zero
                                    ' resultValue2 yields Infinity or NaN, which never counts.
                                    If Math.Abs((resultValue1 - resultValue2) / (resultValue2) * 100) < actionLevel Then
                                        nSelectedRows += 1
                                    End If
                                ElseIf actionLevelNote.ToLower.Contains("%") And actionLevelNote.ToLower.Contains("<") Then
                                    ' When the note also contains "<", a result whose absolute
                                    ' value is below actionLevel counts too, even if its percent
                                    ' change is larger.
                                    If Math.Abs((resultValue1 - resultValue2) / (resultValue2) * 100) < actionLevel Or Math.Abs(resultValue2) < actionLevel Then
                                        nSelectedRows += 1
                                    End If
                                Else
                                    '--- Action Level is a numerical value
                                    If Math.Abs(resultValue2 - resultValue1) < actionLevel Then
                                        ' Without "%" the note is treated as a plain difference:
                                        ' consecutive results closer than actionLevel count.
                                        nSelectedRows += 1
                                    End If
                                End If

                                ' locRecs is 0, 1 and 2 on the first three rows, so this fires
                                ' only on the third row, once at least two comparisons passed.
                                ' Example with actionLevel 0.5 and rows 10.0, 10.2, 10.4:
                                ' differences 10, 0.2, 0.2 bring nSelectedRows to 2 and error 16
                                ' is added.
                                If (nSelectedRows > 1) And (locRecs > 1) Then
                                    'Send Correction/Error Message
                                    AddError(e.Row, e.Row.Table.Columns("result_value"), CType(16, EddErrors))
                                    Exit Sub
                                Else
                                    ' A row that does not trigger the error clears it and becomes
                                    ' the baseline for the next, older row.
                                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), CType(16, EddErrors))
                                    resultValue1 = resultValue2
                                    locRecs += 1
                                    ' After three rows locRecs is 3, so at most three results are
                                    ' ever examined.
                                    If locRecs > 2 Then Exit Sub '-- Shortcircuit remaining records.
                                End If
                            Next
                        End If
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("result_value"), CType(16, EddErrors))
                        Exit Sub
                    End If
                Else
                    ' No parameter row with a value or note for this cas_rn and code: nothing to
                    ' screen.
                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), CType(16, EddErrors))
                End If
            Catch ex As Exception
                ' Any parse or cast failure above, such as a non-numeric history value, leaves the
                ' row unflagged.
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), CType(16, EddErrors))
            End Try
            dr = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Outside loading, each derived depth is written only when both inputs are non-null and parse
    ''' as Decimal; if a parse fails the stored value is kept.
    ''' </summary>
    Private Sub EDGE_CALC01(e As System.Data.DataColumnChangeEventArgs)
        If Not IsLoading Then
            Dim length_of_water_column As Decimal = 0.0
            Dim lnapl_thickness As Decimal = 0.0
            Dim measured_depth_of_well As Decimal = 0.0
            Dim lnapl_depth As Decimal = 0.0
            Dim water_level_depth As Decimal = 0.0
            Dim dnapl_depth As Decimal = 0.0

            Dim dr As DataRow = e.Row

            ' lnapl_depth takes priority over water_level_depth as the top of the column:
            ' measured_depth_of_well 50, lnapl_depth 18 and water_level_depth 20 give 32, not 30.
            If (Not dr.IsNull("lnapl_depth")) AndAlso (Not dr.IsNull("measured_depth_of_well")) Then
                If Decimal.TryParse(dr("lnapl_depth").ToString, lnapl_depth) AndAlso Decimal.TryParse(dr("measured_depth_of_well").ToString, measured_depth_of_well) Then
                    length_of_water_column = measured_depth_of_well - lnapl_depth
                    dr("length_of_water_column") = length_of_water_column
                End If
            ElseIf (Not dr.IsNull("water_level_depth")) AndAlso (Not dr.IsNull("measured_depth_of_well")) Then
                If Decimal.TryParse(dr("water_level_depth").ToString, water_level_depth) AndAlso Decimal.TryParse(dr("measured_depth_of_well").ToString, measured_depth_of_well) Then
                    length_of_water_column = measured_depth_of_well - water_level_depth
                    dr("length_of_water_column") = length_of_water_column
                End If
            End If

            If (Not dr.IsNull("lnapl_depth")) AndAlso (Not dr.IsNull("water_level_depth")) Then
                If Decimal.TryParse(dr("water_level_depth").ToString, water_level_depth) AndAlso Decimal.TryParse(dr("lnapl_depth").ToString, lnapl_depth) Then
                    ' Product thickness is water level minus product depth: 20 - 18 = 2 in the
                    ' example above.
                    lnapl_thickness = water_level_depth - lnapl_depth
                    dr("lnapl_thickness") = lnapl_thickness
                End If
            End If

            If (Not dr.IsNull("dnapl_depth")) AndAlso (Not dr.IsNull("measured_depth_of_well")) Then
                If Decimal.TryParse(dr("dnapl_depth").ToString, dnapl_depth) AndAlso Decimal.TryParse(dr("measured_depth_of_well").ToString, measured_depth_of_well) Then
                    ' dnapl_thickness runs from the well bottom up to dnapl_depth, e.g. 50 - 45 =
                    ' 5; lnapl_thickness is only reused as a holder and its column is not written
                    ' here.
                    lnapl_thickness = measured_depth_of_well - dnapl_depth
                    dr("dnapl_thickness") = lnapl_thickness
                End If
            End If

            dr = Nothing
        End If
    End Sub

    ''' <summary>
    ''' One casing volume is π × radius² × length_of_water_column, with the radius converted to the
    ''' depth unit and cubic units then to purge_vol_unit. Rows lacking any of the four inputs, or
    ''' with non-numeric length or diameter, are left unchanged.
    ''' </summary>
    Private Sub EDGE_CALC02(e As System.Data.DataColumnChangeEventArgs)
        'Well Diameter Volume Calculations

        If Not IsLoading Then
            Dim well_volume As Decimal = 0.0
            Dim length_of_water_column As Decimal = 0.0
            Dim well_diameter As Decimal = 0.0

            If Not (e.Row.IsNull("length_of_water_column") OrElse e.Row.IsNull("depth_unit") _
        OrElse e.Row.IsNull("well_diameter") OrElse e.Row.IsNull("diameter_unit")) Then

                Dim dr As DataRow = e.Row

                If Decimal.TryParse(dr("length_of_water_column").ToString, length_of_water_column) AndAlso Decimal.TryParse(dr("well_diameter").ToString, well_diameter) Then

                    Dim water_column_unit As String = dr("depth_unit").ToString.Trim
                    Dim diameter_unit As String = dr("diameter_unit").ToString.Trim

                    ' Units are compared trimmed and lower-cased; an unlisted depth or diameter
                    ' unit leaves well_volume at 0, which is still written below.
                    Select Case water_column_unit.ToLower
                        Case "ft", "feet", "ft."
                            Select Case diameter_unit.ToLower
                                Case "in", "inch", "in."
                                    ' Each divisor turns a diameter into a radius in feet: 24 is
                                    ' 12 inches per foot times 2, 61 about 30.48 cm per foot times
                                    ' 2, 0.61 is 2 over about 3.28 feet per meter. Example: 10 ft
                                    ' of water in a 2 in well gives 10 × π × (2/24)² ≈ 0.218 cubic
                                    ' feet.
                                    well_volume = length_of_water_column * Math.PI * ((well_diameter / 24) ^ 2)
                                Case "ft", "feet", "ft."
                                    well_volume = length_of_water_column * Math.PI * ((well_diameter / 2) ^ 2)
                                Case "cm", "centimeter", "cm."
                                    well_volume = length_of_water_column * Math.PI * ((well_diameter / 61) ^ 2)
                                Case "m", "meter", "m."
                                    well_volume = length_of_water_column * Math.PI * ((well_diameter / 0.61) ^ 2)
                            End Select

                            ' Cubic feet become gallons (7.48), liters (28.32) or milliliters
                            ' (28317); an unlisted unit stays in cubic feet, and a null unit
                            ' defaults to gallons and writes "gal" back. The example becomes 0.218
                            ' × 7.48 ≈ 1.63 gal.
                            If Not dr.IsNull("purge_vol_unit") Then
                                Select Case dr("purge_vol_unit").ToString.Trim.ToLower
                                    Case "gallon", "gal", "gal.", "g"
                                        well_volume = well_volume * 7.48
                                    Case "liter", "lit", "lit.", "l"
                                        well_volume = well_volume * 28.32
                                    Case "milliliter", "ml", "ml."
                                        well_volume = well_volume * 28317
                                End Select
                            Else
                                well_volume = well_volume * 7.48
                                dr("purge_vol_unit") = "gal"
                            End If

                        Case "m", "meter", "m."
                            Select Case diameter_unit.ToLower
                                Case "in", "inch", "in."
                                    ' In meters the divisors give a radius in meters: 78.7 is
                                    ' about 39.37 inches per meter times 2, 6.56 about 3.28 feet
                                    ' per meter times 2, 200 is 100 cm times 2.
                                    well_volume = length_of_water_column * Math.PI * ((well_diameter / 78.7) ^ 2)
                                Case "ft", "feet", "ft."
                                    well_volume = length_of_water_column * Math.PI * ((well_diameter / 6.56) ^ 2)
                                Case "cm", "centimeter", "cm."
                                    well_volume = length_of_water_column * Math.PI * ((well_diameter / 200) ^ 2)
                                Case "m", "meter", "m."
                                    well_volume = length_of_water_column * Math.PI * ((well_diameter / 2) ^ 2)
                            End Select

                            ' Cubic meters become gallons (264), liters (1000) or milliliters
                            ' (1000000); a null unit defaults to liters and writes "L" back.
                            If Not dr.IsNull("purge_vol_unit") Then
                                Select Case dr("purge_vol_unit").ToString.Trim.ToLower
                                    Case "gallon", "gal", "gal.", "g"
                                        well_volume = well_volume * 264
                                    Case "liter", "lit", "lit.", "l"
                                        well_volume = well_volume * 1000
                                    Case "milliliter", "ml", "ml."
                                        well_volume = well_volume * 1000000
                                End Select
                            Else
                                well_volume = (well_volume * 1000)
                                dr("purge_vol_unit") = "L"
                            End If
                    End Select

                    ' After rounding to two places, values below 9999999 are stored as the first
                    ' seven characters of their text, so 1.63 stays "1.63" while 12345.67 becomes
                    ' "12345.6"; larger values are stored whole.
                    well_volume = Math.Round(well_volume, 2)

                    If well_volume < 9999999 Then
                        dr("well_volume") = Left(well_volume.ToString, 7)
                    Else
                        dr("well_volume") = well_volume '-- Let then nubmer return
                    End If

                End If

                dr = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Purge volume is well_volume times well_volumes_to_purge, e.g. 1.63 × 3 = 4.89 in
    ''' well_volume's unit, computed only when both parse and stored under the same seven-character
    ''' rule.
    ''' </summary>
    Private Sub EDGE_CALC03(e As System.Data.DataColumnChangeEventArgs)
        'Purge Volume Calculations
        If Not IsLoading Then
            Dim purge_vol_calc As Decimal = 0.0
            Dim well_volume As Decimal = 0.0
            Dim well_volumes_to_purge As Decimal = 0.0

            If Not (e.Row.IsNull("well_volume") OrElse e.Row.IsNull("well_volumes_to_purge")) Then
                Dim dr As DataRow = e.Row
                If Decimal.TryParse(dr("well_volume").ToString, well_volume) AndAlso Decimal.TryParse(dr("well_volumes_to_purge").ToString, well_volumes_to_purge) Then
                    purge_vol_calc = well_volume * well_volumes_to_purge
                    purge_vol_calc = Math.Round(purge_vol_calc, 2)

                    If purge_vol_calc < 9999999 Then
                        dr("purge_vol_calc") = Left(purge_vol_calc.ToString, 7)
                    Else
                        dr("purge_vol_calc") = purge_vol_calc
                    End If
                End If

                dr = Nothing
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' A row is a comment when its first column's text starts with any of the format definition's
    ''' comment indicators; with no indicators nothing is a comment.
    ''' </summary>
    Private Function IsCommentRow(row As System.Data.DataRow) As Boolean
        For Each commentStart As String In _formatDefinition.CommentIndicator
            If row(0).ToString.StartsWith(commentStart) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Acts only when DRP_HasDataRow changes: on the first non-empty, non-comment row, or on a
    ''' delete or detach after which no such row remains. The pass below then links or unlinks every
    ''' qualifying table.
    ''' </summary>
    Public Sub DRP_CrossCheck(sender As Object, e As System.Data.DataRowChangeEventArgs)
        Try
            Dim foundData As Boolean = False
            ' On delete or detach the table is rescanned; foundData stays True, and the tables are
            ' unlinked below, only if no data row is left.
            If e.Row.RowState = System.Data.DataRowState.Deleted OrElse e.Row.RowState = System.Data.DataRowState.Detached Then
                foundData = True
                DRP_HasDataRow = False
                For Each row As System.Data.DataRow In e.Row.Table.Rows
                    If Not IsEmptyRow(row) Then
                        If Not IsCommentRow(row(0).ToString, CType(row.Table.DataSet, EddFormatDefinition).CommentIndicator) Then
                            foundData = False
                            DRP_HasDataRow = True
                            Exit For
                        End If
                    End If
                Next
            Else
                ' For adds and edits, nothing more is done once a data row is known; blank and
                ' comment rows never count.
                If DRP_HasDataRow Then Return
                If IsEmptyRow(e.Row) Then Return
                If IsCommentRow(e.Row(0).ToString, CType(e.Row.Table.DataSet, EddFormatDefinition).CommentIndicator) Then Return
                DRP_HasDataRow = True
                foundData = True
            End If

            If Not foundData Then Exit Sub

            For Each tbl As EddTable In e.Row.Table.DataSet.Tables
                ' EPAR2DPR_v1 itself is skipped, as are tables without a data_provider column.
                If tbl.TableName.Equals(EPAR2DPR_v1.TableName) Then Continue For
                If Not tbl.Columns.Contains("data_provider") Then Continue For
                Dim relationName As String = "FK_data_provider_" & tbl.TableName

                ' Linking needs a live row and at least one row in EPAR2DPR_v1; otherwise the same
                ' pass unlinks, so a data row added while EPAR2DPR_v1 is empty removes any
                ' relation instead.
                If e.Row.RowState <> System.Data.DataRowState.Detached AndAlso
                   e.Row.RowState <> System.Data.DataRowState.Deleted AndAlso
                    EPAR2DPR_v1.Rows.Count > 0 Then

                    ' One relation per child table, named FK_data_provider_ plus the table name;
                    ' the unlinking branch removes it by that same name.
                    If Not EPAR2DPR_v1.DataSet.Relations.Contains(relationName) Then
                        Dim pCols As System.Data.DataColumn() = New System.Data.DataColumn() {EPAR2DPR_v1.Columns("data_provider")}
                        Dim cCols As System.Data.DataColumn() = New System.Data.DataColumn() {tbl.Columns("data_provider")}
                        Dim rel As New EddRelation(New System.Data.DataRelation(relationName, pCols, cCols), pCols, cCols)
                        tbl.ParentRelations.Add(rel)
                        CType(EPAR2DPR_v1, EddTable).ChildRelations.Add(rel)
                    End If

                    ' The original lookup is saved only the first time, so later link passes never
                    ' overwrite it with the Nothing set on the next line.
                    If Not DRP_Lookup.ContainsKey(tbl.TableName) Then
                        DRP_Lookup.Add(tbl.TableName, CType(tbl.Columns("data_provider"), EddColumn).Lookup)
                    End If
                    CType(tbl.Columns("data_provider"), EddColumn).Lookup = Nothing

                    For Each row As System.Data.DataRow In tbl.Rows
                        ' Error 69 on data_provider is removed from every row of the linked table.
                        RemoveError(row, row.Table.Columns("data_provider"), CType(69, EddErrors))
                    Next
                Else
                    tbl.ParentRelations.Remove(relationName)
                    CType(EPAR2DPR_v1, EddTable).ChildRelations.Remove(relationName)

                    ' The column's own ParentRelations are cleared as well as the table-level
                    ' relation.
                    If CType(tbl.Columns("data_provider"), EddColumn).ParentRelations IsNot Nothing Then
                        CType(tbl.Columns("data_provider"), EddColumn).ParentRelations = Nothing
                    End If

                    ' The lookup is put back only if one was saved; a table never linked keeps its
                    ' current lookup.
                    If DRP_Lookup.ContainsKey(tbl.TableName) Then
                        CType(tbl.Columns("data_provider"), EddColumn).Lookup = DRP_Lookup.Item(tbl.TableName)
                    End If
                End If
            Next
        Catch ex As Exception
            ' Failures are shown through Message.Show rather than rethrown.
            Message.Show(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only EddColumn columns are checked: the row is empty when each is null or whitespace, and a
    ''' table with no such columns always yields True.
    ''' </summary>
    Private Function IsEmptyRow(ByVal dr As DataRow) As Boolean
        For Each col As DataColumn In dr.Table.Columns
            If TypeOf col Is EddColumn Then
                If Not dr.IsNull(col) AndAlso dr.Item(col).ToString.Trim.Length > 0 Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function
End Class
