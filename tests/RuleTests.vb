''' <summary>J1 and J2: the rules that AddDataHandlers registers, run as the host runs them.</summary>
Public Class RuleTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test starts with an empty Edd.
    ''' </summary>
    Private ReadOnly edd As New Edd()

    <Fact>
    Public Sub SampleNeedsLocationParentAndResults()
        ' S1 has results but no location, so it expects ERR08.
        Dim s1 As DataRow = edd.Add("EPAR2SMP_v1", "sys_sample_code=S1", "sample_type_code=N")
        ' The lower-case "fd" is still treated as a duplicate needing a parent, so the type
        ' comparison ignores case. S2's only result is in EPAR2TRSQC_v1, which is enough to avoid
        ' MissingRelatedRows.
        Dim s2 As DataRow = edd.Add("EPAR2SMP_v1", "sys_sample_code=S2", "sample_type_code=fd", "sys_loc_code=MW-01")
        ' S3 has no result in either table.
        Dim s3 As DataRow = edd.Add("EPAR2SMP_v1", "sys_sample_code=S3", "sample_type_code=N", "sys_loc_code=MW-01")
        edd.Add("EPAR2TRS_v1", "sys_sample_code=S1")
        edd.Add("EPAR2TRSQC_v1", "sys_sample_code=S2")
        edd.Efd.Check()

        Assert.True(edd.Has(s1, "sys_loc_code", EddErrors.ERR08))
        Assert.True(edd.Has(s2, "parent_sample_code", EddErrors.ERR10))
        Assert.True(edd.Has(s3, "", EddErrors.MissingRelatedRows))
        Assert.False(edd.Has(s2, "", EddErrors.MissingRelatedRows))

        ' No second Check follows, so clearing these errors depends on the column change
        ' rechecking the row. A count of 0 means no other error remains on it.
        s1("sys_loc_code") = "MW-01"
        s2("parent_sample_code") = "S1"
        Assert.Equal(0, edd.Count(s1))
        Assert.Equal(0, edd.Count(s2))
    End Sub

    <Fact>
    Public Sub NoResultsAtAllOrACommentRowNeedsNoResults()
        ' With no result rows anywhere, a sample is not expected to be missing its results.
        Dim sample As DataRow = edd.Add("EPAR2SMP_v1", "sys_sample_code=S1")
        ' A sample code starting with # marks a comment row, which the related-rows rule exempts.
        Dim comment As DataRow = edd.Add("EPAR2SMP_v1", "sys_sample_code=#sys_sample_code")
        edd.Efd.Check()
        Assert.False(edd.Has(sample, "", EddErrors.MissingRelatedRows))

        edd.Add("EPAR2TRS_v1", "sys_sample_code=S2")
        ' Once a result exists for another sample, editing an unrelated column rechecks the
        ' sample, and S1 is now expected to lack results.
        sample("sample_name") = "S1"
        comment("sample_name") = "sample_name"
        Assert.True(edd.Has(sample, "", EddErrors.MissingRelatedRows))
        Assert.False(edd.Has(comment, "", EddErrors.MissingRelatedRows))
    End Sub

    <Fact>
    Public Sub ResultRules()
        edd.Add("EPAR2SMP_v1", "sys_sample_code=S1", "sample_date=2024-05-02")
        ' Each value here is meant to trigger one rule: an analysis date before the 2024-05-02
        ' sample date, the qualifier E, a detect flag of Y, a counting error without uncertainty,
        ' and location LB without a lab name.
        Dim result As DataRow = edd.Add("EPAR2TRS_v1", "sys_sample_code=S1", "analysis_date=2024-05-01", "prep_date=2024-05-02",
            "lab_qualifiers=E", "reportable_result=yes", "detect_flag=Y", "result_type_code=TRG", "counting_error=0.1", "analysis_location=LB")
        ' The QC row's analysis date of 2024-05-01 08:00 is also before the sample date, so the
        ' date rule covers EPAR2TRSQC_v1 too.
        Dim qc As DataRow = edd.Add("EPAR2TRSQC_v1", "sys_sample_code=S1", "analysis_date=2024-05-01 08:00", "analysis_location=FI")
        edd.Efd.Check()

        Assert.True(edd.Has(result, "analysis_date", EddErrors.InvalidDateSequence))
        ' A prep date equal to the sample date is not flagged.
        Assert.False(edd.Has(result, "prep_date", EddErrors.InvalidDateSequence))
        Assert.True(edd.Has(qc, "analysis_date", EddErrors.InvalidDateSequence))
        Assert.True(edd.Has(result, "reportable_result", EddErrors.MissingRequiredColumnValue))
        Assert.True(edd.Has(result, "interpreted_qualifiers", EddErrors.RequiredField))
        Assert.True(edd.Has(result, "detect_flag", EddErrors.ERR06))
        Assert.True(edd.Has(result, "uncertainty", EddErrors.RequiredField))
        Assert.True(edd.Has(result, "lab_name_code", EddErrors.RequiredField))
        Assert.True(edd.Has(result, "dilution_factor", EddErrors.RequiredField))
        ' The QC row's location FI does not require a lab name.
        Assert.False(edd.Has(qc, "lab_name_code", EddErrors.RequiredField))

        ' Lower-case "fi" also drops the lab name requirement, so the location comparison ignores
        ' case.
        result("analysis_location") = "fi"
        result("detect_flag") = "N"
        result("lab_qualifiers") = "EP"
        Assert.False(edd.Has(result, "lab_name_code", EddErrors.RequiredField))
        Assert.False(edd.Has(result, "detect_flag", EddErrors.ERR06))
        Assert.True(edd.Has(result, "detect_flag", EddErrors.ERR05))
        ' The reportable_result error clears although that cell was not edited, so its rule reads
        ' other columns of the row.
        Assert.False(edd.Has(result, "reportable_result", EddErrors.MissingRequiredColumnValue))
    End Sub

    <Fact>
    Public Sub LocationRules()
        ' Each value creates one requirement: datum_unit needs datum_start_date, a screen bottom
        ' needs a screen top, and latitude needs coord_sys_desc.
        Dim location As DataRow = edd.Add("EPAR2LOC_v1", "sys_loc_code=MW-01", "datum_unit=ft", "depth_to_bottom_of_screen=20", "latitude=42.1")
        Dim basic As DataRow = edd.Add("SOLRELIX_BasicLOC_v1", "sys_loc_code=MW-01", "depth_to_bottom_of_screen=20")
        Dim plain As DataRow = edd.Add("EPAR2LOC_v1", "sys_loc_code=MW-02")
        edd.Efd.Check()

        Assert.True(edd.Has(location, "datum_start_date", EddErrors.RequiredField))
        Assert.True(edd.Has(location, "depth_to_top_of_screen", EddErrors.RequiredField))
        Assert.True(edd.Has(location, "coord_sys_desc", EddErrors.RequiredField))
        Assert.True(edd.Has(basic, "depth_to_top_of_screen", EddErrors.RequiredField))
        ' A location with none of these columns records no errors at all.
        Assert.Equal(0, edd.Count(plain))

        location("datum_start_date") = "2024-01-01"
        location("depth_to_top_of_screen") = "10"
        location("coord_sys_desc") = "WGS84"
        basic("depth_to_top_of_screen") = "10"
        ' Filling the required columns clears every error without another Check.
        Assert.Equal(0, edd.Count(location))
        Assert.Equal(0, edd.Count(basic))
    End Sub

    <Fact>
    Public Sub BatchMustMatchATestInEitherResultTable()
        ' The apostrophe in S'1 makes sure the key still matches when a value contains a quote.
        Dim test As String() = {"sys_sample_code=S'1", "lab_anl_method_name=8260B", "analysis_date=2024-05-03", "total_or_dissolved=T", "test_type=INITIAL"}
        edd.Add("EPAR2TRS_v1", test)
        ' The batch row repeats the test key of the EPAR2TRS_v1 row, so it has a parent.
        Dim matched As DataRow = edd.Add("EPAR2BAT_v1", test.Concat({"test_batch_id=B1"}).ToArray())
        Dim unmatched As DataRow = edd.Add("EPAR2BAT_v1", "sys_sample_code=S'1", "lab_anl_method_name=6010", "analysis_date=2024-05-03", "total_or_dissolved=T", "test_type=INITIAL")
        edd.Efd.Check()
        Assert.False(edd.Has(matched, "", EddErrors.MatchesParentFromOtherTables))
        Assert.True(edd.Has(unmatched, "", EddErrors.MatchesParentFromOtherTables))

        ' A matching test appears only in EPAR2TRSQC_v1. Editing test_batch_id makes the row be
        ' rechecked, and a match in either result table is enough.
        edd.Add("EPAR2TRSQC_v1", "sys_sample_code=S'1", "lab_anl_method_name=6010", "analysis_date=2024-05-03", "total_or_dissolved=T", "test_type=INITIAL")
        unmatched("test_batch_id") = "B2"
        Assert.False(edd.Has(unmatched, "", EddErrors.MatchesParentFromOtherTables))
    End Sub

    <Fact>
    Public Sub BasicChemistryRules()
        ' The first row has no location and a parent, S9, that exists nowhere. Its analysis date
        ' comes before its sample date, its qualifier P calls for interpreted qualifiers, and its
        ' detect flag is N.
        Dim first As DataRow = edd.Add("SOLRELIX_BasicCHEM_v1", "sys_sample_code=S1", "sample_type_code=N", "parent_sample_code=S9",
            "sample_date=2024-05-02", "analysis_date=2024-05-01", "lab_qualifiers=P", "reportable_result=Yes", "detect_flag=N", "result_type_code=TIC")
        ' The second row is a field duplicate without a parent, and its detect flag Y comes
        ' without a result value.
        Dim second As DataRow = edd.Add("SOLRELIX_BasicCHEM_v1", "sys_sample_code=S2", "sample_type_code=FD", "sys_loc_code=MW-01",
            "detect_flag=Y", "result_type_code=TRG", "interpreted_qualifiers=U")
        edd.Efd.Check()

        Assert.True(edd.Has(first, "sys_loc_code", EddErrors.ERR08))
        Assert.True(edd.Has(first, "parent_sample_code", EddErrors.MatchesParentFromOtherTables))
        Assert.True(edd.Has(first, "analysis_date", EddErrors.InvalidDateSequence))
        Assert.True(edd.Has(first, "reportable_result", EddErrors.MissingRequiredColumnValue))
        Assert.True(edd.Has(first, "interpreted_qualifiers", EddErrors.RequiredField))
        Assert.True(edd.Has(first, "detect_flag", EddErrors.ERR05))
        Assert.True(edd.Has(second, "parent_sample_code", EddErrors.ERR10))
        Assert.True(edd.Has(second, "detect_flag", EddErrors.ERR06))
        ' Exactly these two errors are expected on the second row.
        Assert.Equal(2, edd.Count(second))

        second("parent_sample_code") = "S1"
        second("result_value") = "1.2"
        ' Giving a parent and a result value clears both errors with no Check.
        Assert.Equal(0, edd.Count(second))
        first("parent_sample_code") = DBNull.Value
        ' An empty parent code is not looked up, so the mismatch goes away.
        Assert.False(edd.Has(first, "parent_sample_code", EddErrors.MatchesParentFromOtherTables))
    End Sub

    <Fact>
    Public Sub FieldResultDepthNeedsUnitAndNoFieldWarningsOutsideAFieldHost()
        Dim result As DataRow = edd.Add("EPAR2FRES_v1", "sys_loc_code=MW-01", "cas_rn=PH", "start_depth=0")
        edd.Efd.Check()
        Assert.True(edd.Has(result, "depth_unit", EddErrors.RequiredField))
        ' A count of 1 shows that outside an EDGE domain no field warnings join the depth unit
        ' error.
        Assert.Equal(1, edd.Count(result))

        result("depth_unit") = "ft"
        Assert.Equal(0, edd.Count(result))
    End Sub

    <Fact>
    Public Sub WaterLevelAndPurgeAreCalculated()
        ' For a 2 in diameter, each foot of casing holds about 0.1632 gal.
        Dim row As DataRow = edd.Add("WaterLevel_Purge", "sys_loc_code=MW-01", "lnapl_depth=8", "measured_depth_of_well=30", "dnapl_depth=28",
            "depth_unit=ft", "well_diameter=2", "diameter_unit=in", "well_volumes_to_purge=3")
        ' The calculated columns are expected once the water level depth is assigned.
        row("water_level_depth") = "10"

        Assert.Equal("22", row("length_of_water_column"))
        Assert.Equal("2", row("lnapl_thickness"))
        Assert.Equal("2", row("dnapl_thickness"))
        Assert.Equal("gal", row("purge_vol_unit"))
        ' 22 ft × 0.1632 ≈ 3.59 gal, and 3 well volumes × 3.59 = 10.77 gal to purge.
        Assert.Equal("3.59", row("well_volume"))
        Assert.Equal("10.77", row("purge_vol_calc"))

        Dim table As EddTable = edd.Efd.GetTable("WaterLevel_Purge")
        ' A change made between InitializeLoad and FinalizeLoad does not recalculate, so the water
        ' column stays at 22 even though the depth moved to 40.
        table.InitializeLoad()
        row("measured_depth_of_well") = "40"
        table.FinalizeLoad()
        Assert.Equal("22", row("length_of_water_column"))
    End Sub

    <Fact>
    Public Sub FilesDropTheirHelperRowsAfterALoad()
        Dim file As String = Path.GetTempFileName()
        ' The second line carries a tab-separated file type. Of the four names, only report.pdf is
        ' expected to remain after the load.
        IO.File.WriteAllLines(file, {"samplecocspm_v1.txt", "report.pdf" & vbTab & "PDF", "Facility_Readonly.txt", "edge_historical.txt"})
        Assert.True(edd.Handler.Open(file, edd.Efd, "Files_v1"))
        Assert.Equal({"report.pdf"}, edd.Efd.Tables("Files_v1").Rows.Cast(Of DataRow).Select(Function(r) r("file_name")))
    End Sub

    <Fact>
    Public Sub FirstProviderLinksEveryTableAndTheLastOneUnlinks()
        Dim sample As DataRow = edd.Add("EPAR2SMP_v1", "sys_sample_code=S1", "data_provider=ACME")
        edd.Efd.Check()
        ' ACME is not in the provider lookup yet.
        Assert.True(edd.Has(sample, "data_provider", EddErrors.NotInLookup))
        Dim samples As EddTable = edd.Efd.GetTable("EPAR2SMP_v1")
        Dim lookup As EddLookup = CType(samples.Columns("data_provider"), EddColumn).Lookup

        ' A comment row (# prefix) does not count as a provider, so the lookup object stays the
        ' same.
        edd.Add("EPAR2DPR_v1", "data_provider=#data_provider")
        Assert.Same(lookup, CType(samples.Columns("data_provider"), EddColumn).Lookup)
        ' The first real provider removes the data_provider lookups of both sample and result
        ' tables and links the samples to the providers through a relation. The sample is then
        ' accepted without a Check.
        Dim provider As DataRow = edd.Add("EPAR2DPR_v1", "data_provider=ACME")
        Assert.Null(CType(samples.Columns("data_provider"), EddColumn).Lookup)
        Assert.Null(CType(edd.Efd.Tables("EPAR2TRS_v1").Columns("data_provider"), EddColumn).Lookup)
        Assert.True(samples.ParentRelations.ContainsKey("FK_data_provider_EPAR2SMP_v1"))
        Assert.False(edd.Has(sample, "data_provider", EddErrors.NotInLookup))

        ' Deleting the only provider puts back the same lookup object and drops the relation. A
        ' new Check flags ACME again.
        provider.Delete()
        Assert.Same(lookup, CType(samples.Columns("data_provider"), EddColumn).Lookup)
        Assert.False(samples.ParentRelations.ContainsKey("FK_data_provider_EPAR2SMP_v1"))
        edd.Efd.Check()
        Assert.True(edd.Has(sample, "data_provider", EddErrors.NotInLookup))
    End Sub

    <Fact>
    Public Sub ErrorTextsAndDefaults()
        ' ERR04's text ends with (20) and ERR08's with (8).
        Assert.EndsWith("(20)", edd.Handler.ErrorMessage(EddErrors.ERR04))
        Assert.EndsWith("(8)", edd.Handler.ErrorMessage(EddErrors.ERR08))
        Assert.NotEmpty(edd.Handler.ErrorMessage(EddErrors.MissingRelatedRows))

        Dim err As New EddError()
        err.SetStatus(EddErrors.OutOfRange_Result, EddError.ErrorStatus.ON)
        ' With this status object assigned, AddError is expected to record ERR15 but neither
        ' OutOfRange_Result nor BLANK_NOT_EMPTY.
        edd.Handler.Err = err
        Dim row As DataRow = edd.Add("EPAR2SMP_v1", "sys_sample_code=S1")
        edd.Handler.AddError(row, EddErrors.OutOfRange_Result)
        edd.Handler.AddError(row, EddErrors.BLANK_NOT_EMPTY)
        edd.Handler.AddError(row, EddErrors.ERR15)
        Assert.False(edd.Has(row, "", EddErrors.OutOfRange_Result))
        Assert.False(edd.Has(row, "", EddErrors.BLANK_NOT_EMPTY))
        Assert.True(edd.Has(row, "", EddErrors.ERR15))
    End Sub
End Class
