''' <summary>J12 and J13: the members the host calls while it imports an EDD.</summary>
Public Class ImportTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test has its own Edd.
    ''' </summary>
    Private ReadOnly edd As New Edd()

    ''' <summary>The target data set of an import: its samples and tests.</summary>
    Private Function Target() As DataRow
        ' Sample S1 has sample_id 5, and both tests below belong to it.
        Dim data As New DataSet()
        Dim samples As DataTable = data.Tables.Add("dt_sample")
        samples.Columns.Add("sys_sample_code")
        samples.Columns.Add("sample_id", GetType(Integer))
        samples.Rows.Add("S1", 5)
        Dim tests As DataTable = data.Tables.Add("dt_test")
        tests.Columns.Add("test_id", GetType(Integer))
        tests.Columns.Add("sample_id", GetType(Integer))
        tests.Columns.Add("analytic_method")
        tests.Columns.Add("analysis_date", GetType(Date))
        tests.Columns.Add("fraction")
        tests.Columns.Add("test_type")
        ' Test 42 is the lab test key: method 8260B on 2024-05-03, fraction T, type INITIAL.
        tests.Rows.Add(42, 5, "8260B", #5/3/2024#, "T", "INITIAL")
        ' Test 43 is a field measurement whose date carries the time 13:30, matching the field
        ' result's result_date.
        tests.Rows.Add(43, 5, "FIELD MEASURE", #5/4/2024 1:30:00 PM#, "N", "INITIAL")
        ' A new dt_test row is never added, but it still points to its table and data set, from
        ' which the samples and tests can be reached.
        Return tests.NewRow()
    End Function

    <Fact>
    Public Sub TestIdIsFoundByItsKeyOrIsMinusOne()
        Dim result As DataRow = edd.Add("EPAR2TRS_v1", "sys_sample_code=S1", "lab_anl_method_name=8260B", "analysis_date=2024-05-03", "total_or_dissolved=T", "test_type=INITIAL")
        Dim field As DataRow = edd.Add("EPAR2FRES_v1", "sys_sample_code=S1", "result_date=2024-05-04 13:30")
        Dim other As DataRow = edd.Add("EPAR2TRS_v1", "sys_sample_code=S1", "lab_anl_method_name=6010", "analysis_date=2024-05-03", "total_or_dissolved=T", "test_type=INITIAL")
        Dim unknown As DataRow = edd.Add("EPAR2TRS_v1", "sys_sample_code=S9", "lab_anl_method_name=8260B", "analysis_date=2024-05-03", "total_or_dissolved=T", "test_type=INITIAL")

        ' S1 resolves to sample_id 5, and method 8260B, date 2024-05-03, total_or_dissolved T and
        ' test_type INITIAL match test 42.
        Assert.Equal(42, edd.Handler.GetTestID(result, Target()))
        ' The field result carries no method, so it is expected to match test 43 by its sample and
        ' its date and time.
        Assert.Equal(43, edd.Handler.GetTestID(field, Target()))
        ' Only the method differs from test 42, and that is enough for -1.
        Assert.Equal(-1, edd.Handler.GetTestID(other, Target()))
        ' S9 is missing from dt_sample, so no sample_id exists to match and the result is -1.
        Assert.Equal(-1, edd.Handler.GetTestID(unknown, Target()))
    End Sub

    ''' <summary>
    ''' Each case checks whether one assigned column makes the member return True. For example,
    ''' start_date drives dt_measure_datum for EPAR2WEL_v1 but not for EPAR2LOC_v1, and well_ID
    ''' drives dt_basic_well but not dt_well.
    ''' </summary>
    <Theory>
    <InlineData("Populate_dt_measure_datum", "EPAR2LOC_v1", "datum_start_date=2024-01-01", True)>
    <InlineData("Populate_dt_measure_datum", "EPAR2WEL_v1", "start_date=2024-01-01", True)>
    <InlineData("Populate_dt_measure_datum", "EPAR2LOC_v1", "start_date=2024-01-01", False)>
    <InlineData("Populate_dt_static_props", "EPAR2GEO_v1", "specific_gravity=2.6", True)>
    <InlineData("Populate_dt_static_props", "EPAR2GEO_v1", "liquid_limit=30", False)>
    <InlineData("Populate_dt_atterberg", "EPAR2GEO_v1", "liquid_limit=30", True)>
    <InlineData("Populate_dt_atterberg", "EPAR2GEO_v1", "specific_gravity=2.6", False)>
    <InlineData("Populate_dt_coordinate", "EPAR2LOC_v1", "alt_x_coord=1", True)>
    <InlineData("Populate_dt_coordinate", "EPAR2LOC_v1", "longitude=1", False)>
    <InlineData("Populate_rt_company", "EPAR2LOC_v1", "subcontractor_name_code=ACME", True)>
    <InlineData("Populate_rt_company", "EPAR2LOC_v1", "", False)>
    <InlineData("Populate_construct_contractor", "EPAR2WEL_v1", "construct_contractor=ACME", True)>
    <InlineData("Populate_construct_contractor", "EPAR2WEL_v1", "", False)>
    <InlineData("Populate_lab_name_code", "EPAR2TRS_v1", "lab_name_code=LAB1", True)>
    <InlineData("Populate_lab_name_code", "EPAR2TRS_v1", "", False)>
    <InlineData("Populate_dt_well_segment", "EPAR2LOC_v1", "depth_to_top_of_screen=5", True)>
    <InlineData("Populate_dt_well_segment", "EPAR2LOC_v1", "depth_to_bottom_of_screen=5", False)>
    <InlineData("Populate_dt_well", "EPAR2LOC_v1", "top_casing_elev=100", True)>
    <InlineData("Populate_dt_well", "EPAR2LOC_v1", "well_ID=W1", False)>
    <InlineData("Populate_dt_basic_well", "EPAR2LOC_v1", "well_ID=W1", True)>
    <InlineData("Populate_dt_basic_well", "EPAR2LOC_v1", "depth_to_bedrock=9", False)>
    <InlineData("HasTaskCode", "EPAR2SMP_v1", "task_code=GW", True)>
    <InlineData("HasTaskCode", "EPAR2SMP_v1", "", False)>
    Public Sub PopulateDecisions(member As String, table As String, value As String, expected As Boolean)
        ' An empty value splits to no assignments because of RemoveEmptyEntries, so the row holds
        ' only defaults. Otherwise it holds exactly one assignment.
        Dim row As DataRow = edd.Add(table, value.Split({";"c}, StringSplitOptions.RemoveEmptyEntries))
        ' CallByName binds the member by name at run time and passes the row as its only argument.
        Assert.Equal(expected, CallByName(edd.Handler, member, CallType.Method, row))
    End Sub

    <Theory>
    <InlineData("EPAR2LOC_v1", "subcontractor_name_code", "Acme Environmental Drilling", "Acme Environmental D")>
    <InlineData("EPAR2TRSQC_v1", "lab_name_code", "LAB1", "LAB1")>
    <InlineData("EPAR2WEL_v1", "construct_contractor", "Acme", "Acme")>
    Public Sub SubcontractorLongNamesAreCutToTwenty(table As String, column As String, value As String, expected As String)
        ' "Acme Environmental Drilling" has 27 characters and keeps its first 20, "Acme
        ' Environmental D". Shorter values pass through unchanged, whichever of the three tables
        ' and columns they come from.
        Assert.Equal(expected, edd.Handler.HandleSubcontractorLongNames(edd.Add(table, column & "=" & value)))
    End Sub

    <Fact>
    Public Sub ResultAndWaterLevelDates()
        ' A date and a time combine into one value, a date alone gives midnight, and a time
        ' without a date gives Date.MinValue.
        Assert.Equal(#5/4/2024 1:30:00 PM#, edd.Handler.GetResultDate(edd.Add("EPAR2FRES_v1", "result_date=2024-05-04", "result_time=13:30")))
        Assert.Equal(#5/4/2024#, edd.Handler.GetResultDate(edd.Add("EPAR2FRES_v1", "result_date=2024-05-04")))
        Assert.Equal(Date.MinValue, edd.Handler.GetResultDate(edd.Add("EPAR2FRES_v1", "result_time=13:30")))
        Dim level As DataRow = edd.Add("WaterLevel_Purge", "sample_date=2024-05-04", "measurement_time=08:15")
        ' Water levels combine sample_date with measurement_time instead.
        Assert.Equal(#5/4/2024 8:15:00 AM#, edd.Handler.GetWaterLevelDate(level, Nothing))
    End Sub
End Class
