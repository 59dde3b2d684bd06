''' <summary>J9, J10 and J11: the grid events, with the host's grid and object stood in.</summary>
Public Class GridTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from an empty Edd.
    ''' </summary>
    Private ReadOnly edd As New Edd()

    Private Function Cell(row As DataRow, key As String) As GridCellEventArgs
        ' The cell is reached through the DataRowView of the table's default view that wraps the
        ' row. First throws if the view does not contain the row.
        Return New GridCellEventArgs(New GridRow(row.Table.DefaultView.Cast(Of DataRowView).First(Function(v) v.Row Is row)).Cells(key))
    End Function

    Private Function Choices(column As String) As String()
        ' This reads the lookup after the dropdown handler has narrowed it. Duplicates are kept,
        ' which is why PVC appears twice in the expected lists.
        Dim lookup As EddLookup = CType(edd.Efd.Tables("EPAR2WSG_v1").Columns(column), EddColumn).Lookup
        Return lookup.Cast(Of DataRowView).Select(Function(v) v(column).ToString).OrderBy(Function(v) v).ToArray()
    End Function

    <Fact>
    Public Sub LinkedDropDownsNarrowEachOther()
        Dim blank As DataRow = edd.Add("EPAR2WSG_v1", "sys_loc_code=MW-01")
        edd.Handler.Grid_BeforeCellListDropDown(Nothing, Cell(blank, "material_type_code"), New GridHost(edd.Efd))
        ' A row with no segment type sees the full material list of five entries.
        Assert.Equal({"BENTONITE", "PVC", "PVC", "SAND", "SS"}, Choices("material_type_code"))

        ' A segment type of SCREEN narrows the materials to PVC, PVC and SS. A material of PVC
        ' narrows the segments to three entries.
        Dim row As DataRow = edd.Add("EPAR2WSG_v1", "sys_loc_code=MW-01", "segment_type=SCREEN", "material_type_code=PVC")
        edd.Handler.Grid_BeforeCellListDropDown(Nothing, Cell(row, "material_type_code"), New GridHost(edd.Efd))
        Assert.Equal({"PVC", "PVC", "SS"}, Choices("material_type_code"))
        edd.Handler.Grid_BeforeCellListDropDown(Nothing, Cell(row, "segment_type"), New GridHost(edd.Efd))
        Assert.Equal({"SCREEN", "SCREEN", "SOLID_WELL_RISER"}, Choices("segment_type"))

        ' Going back to the blank row restores both full lists, so the narrowing is worked out
        ' again at each dropdown.
        edd.Handler.Grid_BeforeCellListDropDown(Nothing, Cell(blank, "material_type_code"), New GridHost(edd.Efd))
        Assert.Equal({"BENTONITE", "PVC", "PVC", "SAND", "SS"}, Choices("material_type_code"))
        edd.Handler.Grid_BeforeCellListDropDown(Nothing, Cell(blank, "segment_type"), New GridHost(edd.Efd))
        Assert.Equal({"FILTER_PACK", "SCREEN", "SCREEN", "SEAL", "SOLID_WELL_RISER"}, Choices("segment_type"))
    End Sub

    <Theory>
    <InlineData("EPAR2SMP_v1", "sample_type_code=N", "sample_type_code", "sys_loc_code", 8)>
    <InlineData("EPAR2TRS_v1", "counting_error=0.1", "counting_error", "uncertainty", EddErrors.RequiredField)>
    <InlineData("EPAR2TRSQC_v1", "analysis_location=LB", "analysis_location", "qc_level", EddErrors.RequiredField)>
    <InlineData("EPAR2LOC_v1", "datum_value=100", "datum_value", "datum_start_date", EddErrors.RequiredField)>
    <InlineData("EPAR2FRES_v1", "start_depth=0", "start_depth", "depth_unit", EddErrors.RequiredField)>
    <InlineData("SOLRELIX_BasicCHEM_v1", "sample_type_code=FD", "sample_type_code", "parent_sample_code", 10)>
    <InlineData("SOLRELIX_BasicLOC_v1", "depth_to_bottom_of_screen=20", "depth_to_bottom_of_screen", "depth_to_top_of_screen", EddErrors.RequiredField)>
    Public Sub AnUpdateRechecksTheDependentCells(table As String, value As String, key As String, dependent As String, code As EddErrors)
        Dim row As DataRow = edd.Add(table, value)
        ' No Check runs here, so the expected error on the dependent column can come only from the
        ' update handler rechecking it.
        edd.Handler.Grid_AfterCellUpdate(Nothing, Cell(row, key), New GridHost(edd.Efd))
        Assert.True(edd.Has(row, dependent, code))
    End Sub

    <Fact>
    Public Sub AnUnroutedTableOrColumnRechecksNothing()
        ' Unlike the routed counting_error case above, an update to result_value here is expected
        ' to leave uncertainty unchecked.
        Dim row As DataRow = edd.Add("EPAR2TRS_v1", "counting_error=0.1")
        edd.Handler.Grid_AfterCellUpdate(Nothing, Cell(row, "result_value"), New GridHost(edd.Efd))
        ' The invalid segment type would be an error under a check, yet this update is expected to
        ' record nothing.
        Dim well As DataRow = edd.Add("EPAR2WSG_v1", "segment_type=BOGUS")
        edd.Handler.Grid_AfterCellUpdate(Nothing, Cell(well, "segment_type"), New GridHost(edd.Efd))
        Assert.Equal(0, edd.Count(row) + edd.Count(well))
    End Sub

    <Theory>
    <InlineData(".pdf", "PDF")>
    <InlineData(".xyz", ".xyz")>
    Public Sub CellButtonFillsTheFileFields(extension As String, fileType As String)
        Dim pdf As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & extension)
        ' Only the bytes matter here: the extension alone decides the expected file type.
        File.WriteAllText(pdf, "%PDF-1.4")
        ' The old file name shows that the click overwrites an existing value.
        Dim row As DataRow = edd.Add("Files_v1", "file_name=old.txt")

        ' This is set up before the click, because the click is what raises the Select File
        ' dialog.
        AnswerFileDialog("Select File", "Open", pdf)
        edd.Handler.Grid_ClickCellButton(Nothing, Cell(row, "file_name"), New GridHost(edd.Efd))

        Assert.Equal(Path.GetFileName(pdf), row("file_name"))
        ' A known extension such as .pdf maps to PDF, while an unknown one is stored as given.
        Assert.Equal(fileType, row("file_type"))
        ' A one-second tolerance allows for how precisely the creation time is stored.
        Assert.Equal(File.GetCreationTime(pdf), CDate(row("file_date")), TimeSpan.FromSeconds(1))
        ' The content column holds the file's bytes in Base64.
        Assert.Equal(Convert.ToBase64String(File.ReadAllBytes(pdf)), row("content"))
    End Sub
End Class
